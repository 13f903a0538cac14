' Sends the flat request message to the core-banking web service and returns its reply.
Public Class clsFinnacleWSConnector

    Private Shared ReadOnly objHttpClient As New HttpClient()

    ''' <summary>Service URL (FINWS_SERVICE_URL), read on every call; the default points at the
    ''' loopback stand-in that stubs/start.sh starts.</summary>
    Private Shared ReadOnly Property ServiceUrl As String
        Get
            Return If(Environment.GetEnvironmentVariable("FINWS_SERVICE_URL"), "http://localhost:18080/finws/")
        End Get
    End Property

    ''' <summary>POSTs the request's XML text to the service and loads the reply. Any failure (no
    ''' answer, an HTTP error, a reply that is not XML) is thrown as FinnacleWSConnectorException
    ''' with the cause as InnerException.</summary>
    Public Function GetFinWSResponse(ByVal xmlDocfinwsRequest As XmlDocument, ByVal xmlComeFromIntegra As XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As XmlDocument
        Try
            Using content As New StringContent(xmlDocfinwsRequest.OuterXml, Encoding.UTF8, "text/xml")
                Using response As HttpResponseMessage = objHttpClient.PostAsync(ServiceUrl, content).GetAwaiter().GetResult()
                    response.EnsureSuccessStatusCode()
                    Dim xmlReply As New XmlDocument()
                    xmlReply.LoadXml(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                    Return xmlReply
                End Using
            End Using
        Catch ex As Exception
            Throw New FinnacleWSConnectorException("FinWS call failed for request " & iRequest_Id & " (interface " & iInterface_Mode & ")", ex)
        End Try
    End Function

End Class
