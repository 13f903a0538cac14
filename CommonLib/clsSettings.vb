' Settings of the library, read from environment variables on every use. The defaults point at the
' loopback stand-ins that stubs/start.sh starts.
Public Class clsSettings

    ''' <summary>SqlClient connection string of the integration database (FINWS_DB_CONNECTION).</summary>
    Public Shared ReadOnly Property ConnectionString As String
        Get
            Return If(Environment.GetEnvironmentVariable("FINWS_DB_CONNECTION"), "Server=tcp:localhost,14330;Database=FinWS;User Id=finws;Password=finws;Encrypt=False;Pooling=false")
        End Get
    End Property

    ''' <summary>Folder that clsWriteErrorLog writes its log files into (FINWS_LOG_FOLDER).</summary>
    Public Shared ReadOnly Property LogFolder As String
        Get
            Return If(Environment.GetEnvironmentVariable("FINWS_LOG_FOLDER"), Path.Combine(Path.GetTempPath(), "finws-logs"))
        End Get
    End Property

End Class
