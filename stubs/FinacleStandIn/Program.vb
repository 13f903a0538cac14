' Stand-in for the bank's core-banking web service, for development and tests only. An HttpListener
' on loopback (FINWS_SERVICE_URL, default http://localhost:18080/finws/) that takes the flat <XML>
' message, with the accounts (number, currency, balance) from accounts.csv beside it and the holds in
' memory. PrivateUse125 starting P places a hold of AmountTransaction, N releases that much; AcID2
' present moves AmountTransaction from AcID1 to AcID2; else it is a balance enquiry. It answers
' ActionCode 000, 114 for an unknown account or 116 for more than the free balance (balance less
' holds), echoes the STAN, and for a balance gives AdditionalPrivateData with the booked balance at
' offset 18, the free balance at 52 (17 characters, signed, two implied decimals) and the currency at 85.
Module Program

    Private ReadOnly Currencies As New Dictionary(Of String, String)
    Private ReadOnly Balances As New Dictionary(Of String, Decimal)
    Private ReadOnly Holds As New Dictionary(Of String, Decimal)

    Sub Main()
        For Each line As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "accounts.csv")).Skip(1)
            Dim fields As String() = line.Split(","c)
            If fields.Length < 3 Then Continue For
            Currencies(fields(0).Trim()) = fields(1).Trim()
            Balances(fields(0).Trim()) = Decimal.Parse(fields(2), CultureInfo.InvariantCulture)
            Holds(fields(0).Trim()) = 0D
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add(If(Environment.GetEnvironmentVariable("FINWS_SERVICE_URL"), "http://localhost:18080/finws/"))
        listener.Start()
        Console.WriteLine("Bank stand-in listening on " & listener.Prefixes.First())
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim reply As String
            Try
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    Dim request As New XmlDocument()
                    request.LoadXml(reader.ReadToEnd())
                    reply = Answer(request)
                End Using
            Catch ex As Exception
                context.Response.StatusCode = 400
                reply = ex.Message
            End Try
            Dim body As Byte() = Encoding.UTF8.GetBytes(reply)
            context.Response.ContentType = "text/xml"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Field(ByVal request As XmlDocument, ByVal name As String) As String
        Dim node As XmlNode = request.DocumentElement(name)
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    ' The account number: ExtendedPAN, else AcID1 without its bank and branch prefixes.
    Private Function AccountOf(ByVal request As XmlDocument) As String
        Dim account As String = Field(request, "ExtendedPAN")
        If account Is Nothing Then account = Field(request, "AcID1").Trim().Split(" "c).Last()
        Return account.Trim()
    End Function

    Private Function Answer(ByVal request As XmlDocument) As String
        Dim account As String = AccountOf(request)
        Dim marker As String = Field(request, "PrivateUse125")
        Dim target As String = Field(request, "AcID2")?.Trim()
        Dim extra As String = ""
        Dim code As String = "000"
        If Not Balances.ContainsKey(account) OrElse (target IsNot Nothing AndAlso Not Balances.ContainsKey(target)) Then
            code = "114"
        ElseIf marker IsNot Nothing OrElse target IsNot Nothing Then
            Dim amount As Decimal = Decimal.Parse(Field(request, "AmountTransaction"), CultureInfo.InvariantCulture)
            If marker IsNot Nothing AndAlso marker.StartsWith("N") Then
                Holds(account) = Math.Max(0D, Holds(account) - amount)
            ElseIf amount > Balances(account) - Holds(account) Then
                code = "116"
            ElseIf marker IsNot Nothing Then
                Holds(account) += amount
            Else
                Balances(account) -= amount
                Balances(target) += amount
            End If
        Else
            extra = "<AdditionalPrivateData>" & New String(" "c, 18) & Figure(Balances(account)) & New String(" "c, 17) &
                    Figure(Balances(account) - Holds(account)) & New String(" "c, 16) & Currencies(account) & "</AdditionalPrivateData>"
        End If
        Console.WriteLine(account & ": " & code)
        Return "<XML><STAN>" & SecurityElement.Escape(Field(request, "STAN")) & "</STAN><ActionCode>" & code & "</ActionCode>" & extra & "</XML>"
    End Function

    ' Sign and 16 digits with two implied decimals: 123.45 gives +0000000000012345.
    Private Function Figure(ByVal amount As Decimal) As String
        Return If(amount < 0, "-", "+") & Math.Abs(Decimal.Round(amount * 100)).ToString("0000000000000000", CultureInfo.InvariantCulture)
    End Function

End Module
