' Helpers shared by the integration classes.
Public Class clsShared

    ''' <summary>Returns the request text with the values of the named elements (a comma-separated
    ''' list) masked with asterisks, so that it can be stored; with no names the text is unchanged.</summary>
    Public Function UpdateSecureParamInCoreBankingReq(ByVal strRequestXml As String, ByVal strParamNames As String) As String
        For Each strName As String In strParamNames.Split(","c)
            strName = strName.Trim()
            If strName <> "" Then
                strRequestXml = Regex.Replace(strRequestXml, "(<" & Regex.Escape(strName) & "(\s[^>]*)?>)([^<]*)(</" & Regex.Escape(strName) & ">)",
                                              Function(m) m.Groups(1).Value & New String("*"c, m.Groups(3).Length) & m.Groups(4).Value)
            End If
        Next
        Return strRequestXml
    End Function

End Class
