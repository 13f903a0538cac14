' Records a request's progress: its status with a time stamp, and the XML texts sent and returned.
Public Class clsDBUpdate

    ''' <summary>Sets the request's Status and stamps the named time column
    ''' (Request_ProcessTime or Request_CompleteTime) with the current time.</summary>
    Public Sub UpdateRequestStatusByReqId(ByVal iRequest_Id As Integer, ByVal iStatus As Integer, ByVal strColumnName As String)
        ExecProcedure("UspUpdateRequestStatusByReqId", New Object() {"@Request_Id", iRequest_Id, "@Status", iStatus, "@ColumnName", strColumnName})
    End Sub

    ''' <summary>Stores an XML text under the request: type 2 is the outgoing bank message, type 1
    ''' the reply to the caller.</summary>
    Public Sub SaveRequestResponseXML(ByVal iRequest_Id As Integer, ByVal iXmlType As Integer, ByVal strXml As String)
        ExecProcedure("UspSaveRequestResponseXML", New Object() {"@Request_Id", iRequest_Id, "@XML_Type", iXmlType, "@XML_Text", strXml})
    End Sub

    ''' <summary>Calls the stored procedure with the given name and value pairs as parameters.</summary>
    Private Sub ExecProcedure(ByVal strProcedure As String, ByVal arrNamesAndValues() As Object)
        Using con As New SqlConnection(clsSettings.ConnectionString)
            Using cmd As New SqlCommand(strProcedure, con)
                cmd.CommandType = CommandType.StoredProcedure
                For i As Integer = 0 To arrNamesAndValues.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(arrNamesAndValues(i)), arrNamesAndValues(i + 1))
                Next
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
