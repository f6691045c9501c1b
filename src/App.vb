''' <summary>
''' The program's settings file.
''' </summary>
Public Class App
    ''' <summary>
    ''' The INI settings file, PLCAP.ini beside the program.
    ''' </summary>
    Public Shared 配置文件 As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PLCAP.ini")
End Class

''' <summary>
''' The PLC's settings from the settings file.
''' </summary>
Public Class PlcConfig
    ''' <summary>
    ''' The connection string of the SQL Server that holds the tables (PLCAP.sql): [PLC] ConnectionString.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString As String
        Get
            Return GetINI("PLC", "ConnectionString", "", App.配置文件)
        End Get
    End Property
End Class
