' The caller's part: registers a request file in the database and passes it to the library.
' Usage: dotnet run --project example -- <mode> <request file>
Public Module Program

    Function Main(ByVal args As String()) As Integer
        Dim request As New XmlDocument()
        request.Load(args(1))
        Dim mode As Integer = CInt(args(0))
        Try
            Dim reply As XmlDocument = New clsFinnacleWSXMLtransformation().RequesXmlTransformation(request, mode, RegisterRequest(mode, request))
            Console.WriteLine(reply.OuterXml)
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Stores the request under its interface mode and returns its new Request_Id.</summary>
    Public Function RegisterRequest(ByVal mode As Integer, ByVal request As XmlDocument) As Integer
        Using con As New SqlConnection(clsSettings.ConnectionString)
            Using cmd As New SqlCommand("UspRegisterRequest", con)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Interface_Mode", mode)
                cmd.Parameters.AddWithValue("@Request_XML", request.OuterXml)
                con.Open()
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

End Module
