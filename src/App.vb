''' <summary>
''' The program's settings file.
''' </summary>
Public Class App
    ''' <summary>
    ''' The INI settings file, PLCAP.ini beside the program.
    ''' </summary>
    Public Shared 配置文件 As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PLCAP.ini")
End Class
