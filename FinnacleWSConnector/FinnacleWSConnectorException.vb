' Thrown by clsFinnacleWSConnector when the service can't be reached or its reply can't be read;
' InnerException holds the cause.
Public Class FinnacleWSConnectorException
    Inherits Exception

    Public Sub New(ByVal strMessage As String, ByVal innerException As Exception)
        MyBase.New(strMessage, innerException)
    End Sub

End Class
