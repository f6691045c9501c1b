/* Stand-in for a serial port's modem lines, parity and sent output on a pty, preloaded into the
   tests' mono. A pty refuses the modem-line ioctls that Mono's SerialPort uses to set DTR and RTS,
   and it drops the parity and character size bits, which glibc's tcsetattr then reports as EINVAL.
   On a pty slave, the modem-line ioctls succeed here and keep the lines' bits per descriptor, and
   such a tcsetattr, whose other settings the pty took, succeeds. On Windows a port's Write returns
   once the bytes are sent, so a DiscardOutBuffer right after it drops nothing; a pty keeps them
   until the device end reads, so tcflush leaves a pty slave's output alone. Every other call goes
   through unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>
#include <termios.h>

static int lines[1024];

static int pty(int fd)
{
	struct stat st;
	return fd >= 0 && fd < 1024 && fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) &&
	       major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real)(int, unsigned long, ...);
	va_list ap;
	va_start(ap, request);
	int *arg = va_arg(ap, int *);
	va_end(ap);
	if (!real)
		real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
	int rc = real(fd, request, arg), e = errno;
	if (rc != 0 && pty(fd)) {
		switch (request) {
		case TIOCMGET: *arg = lines[fd]; return 0;
		case TIOCMSET: lines[fd] = *arg; return 0;
		case TIOCMBIS: lines[fd] |= *arg; return 0;
		case TIOCMBIC: lines[fd] &= ~*arg; return 0;
		}
	}
	errno = e;
	return rc;
}

int tcsetattr(int fd, int action, const struct termios *t)
{
	static int (*real)(int, int, const struct termios *);
	if (!real)
		real = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");
	int rc = real(fd, action, t), e = errno;
	if (rc != 0 && e == EINVAL && (t->c_cflag & (PARENB | CSIZE)) != CS8 && pty(fd))
		return 0;
	errno = e;
	return rc;
}

int tcflush(int fd, int queue)
{
	static int (*real)(int, int);
	if (!real)
		real = (int (*)(int, int))dlsym(RTLD_NEXT, "tcflush");
	if (queue != TCIFLUSH && pty(fd)) {
		if (queue == TCOFLUSH)
			return 0;
		queue = TCIFLUSH;
	}
	return real(fd, queue);
}
