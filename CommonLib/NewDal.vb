' Data access for the text queries that the integration classes build.
Public Class NewDal

    ''' <summary>Runs the text on the integration database and returns the first column of the
    ''' first row, or Nothing when there is no row.</summary>
    Public Function ExecScalerQuiery(ByVal sql As String) As Object
        Using con As New SqlConnection(clsSettings.ConnectionString)
            Using cmd As New SqlCommand(sql, con)
                con.Open()
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Class
