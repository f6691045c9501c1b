' Stand-in for the outside logging library Garretor.Logging: its LoggerFactory.Instance hands on to
' the served Microsoft.Extensions.Logging with the console provider.
Imports Microsoft.Extensions.Logging

Namespace Garretor.Logging
    Public NotInheritable Class LoggerFactory
        ''' <summary>
        ''' The program's one logger factory, writing to the console.
        ''' </summary>
        Public Shared ReadOnly Property Instance As ILoggerFactory =
            Microsoft.Extensions.Logging.LoggerFactory.Create(Sub(b) b.AddSimpleConsole())
    End Class
End Namespace
