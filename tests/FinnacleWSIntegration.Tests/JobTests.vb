' Runs each job through RequesXmlTransformation as the example joins it, against the stand-ins that
' stubs/start.sh starts. Every test uses its own accounts (stubs/FinacleStandIn/accounts.csv) and its
' own references. The tests share one class so that none runs while another changes the service URL.
Public Class JobTests

    Private ReadOnly PgConnection As String = If(Environment.GetEnvironmentVariable("FINWS_PG_CONNECTION"), "Host=localhost;Port=55432;Username=postgres;Database=finws")

    ''' <summary>
    ''' The request is registered before the library runs, so the same new Request_Id is passed in
    ''' and handed back through requestId for looking up saved texts afterwards.
    ''' </summary>
    Private Function Run(ByVal mode As Integer, ByVal requestText As String, Optional ByRef requestId As Integer = 0) As XmlDocument
        Dim request As New XmlDocument()
        request.LoadXml(requestText)
        requestId = Example.Program.RegisterRequest(mode, request)
        Return New clsFinnacleWSXMLtransformation().RequesXmlTransformation(request, mode, requestId)
    End Function

    Private Shared Function Field(ByVal reply As XmlDocument, ByVal name As String) As String
        ' A missing Data child or field gives a NullReferenceException here, which fails the test
        ' rather than comparing against an empty value.
        Return reply.DocumentElement("Data")(name).InnerText
    End Function

    Private Function Balance(ByVal account As String) As XmlDocument
        Return Run(3, "<Root><Data><CustId>C-" & account & "</CustId><AccountNo>" & account & "</AccountNo></Data></Root>")
    End Function

    Private Function Hold(ByVal mode As Integer, ByVal refNo As String, ByVal account As String, Optional ByVal amount As String = "", Optional ByRef requestId As Integer = 0) As XmlDocument
        ' A modify (mode 26) refers to the hold only by TransactionId, while place and release
        ' carry RefNo and CustID; reusing one refNo ties the three calls together, and the empty
        ' default amount is what a release sends.
        Dim reference As String = If(mode = 26, "<TransactionId>" & refNo & "</TransactionId>", "<RefNo>" & refNo & "</RefNo><CustID>C-" & account & "</CustID>")
        Return Run(mode, "<Root><Data>" & reference & "<AccountNo>" & account & "</AccountNo><Amount>" & amount & "</Amount></Data></Root>", requestId)
    End Function

    Private Function SavedText(ByVal requestId As Integer, ByVal xmlType As Integer) As String
        Using con As New NpgsqlConnection(PgConnection)
            con.Open()
            ' XML_Type 2 is the bank message and 1 the reply to the caller, as clsDBUpdate stores
            ' them.
            Using cmd As New NpgsqlCommand("SELECT XML_Text FROM RequestResponseXML WHERE Request_Id = @id AND XML_Type = @type", con)
                cmd.Parameters.AddWithValue("id", requestId)
                cmd.Parameters.AddWithValue("type", xmlType)
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' The bank message field as saved (type 2) for the request.
    Private Function SentField(ByVal requestId As Integer, ByVal name As String) As String
        Dim sent As New XmlDocument()
        sent.LoadXml(SavedText(requestId, 2))
        Return sent.DocumentElement(name).InnerText
    End Function

    Private Shared Function NewRef() As String
        ' Each call gives a fresh reference, so no two holds share one, even across runs against
        ' the same database.
        Return "T-" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub BalanceEnquiry_GivesCurrencyAndBalance()
        ' The expected figures assume 2002001 starts with 1234.56 USD free in accounts.csv.
        Dim reply As XmlDocument = Balance("2002001")
        Assert.Equal("INT_Response_GetAccountBalance", reply.DocumentElement.Name)
        Assert.Equal("S", Field(reply, "Status"))
        Assert.Equal("2002001", Field(reply, "AccountNo"))
        Assert.Equal("USD", Field(reply, "Currency"))
        Assert.Equal("1234.56", Field(reply, "FreeBalance"))
        ' The declaration and comment ahead of Root check that a prolog does not change the
        ' answer.
        Dim declared As XmlDocument = Run(3, "<?xml version=""1.0""?><!-- enquiry --><Root><Data><CustId>C1</CustId><AccountNo>2002001</AccountNo></Data></Root>")
        Assert.Equal("1234.56", Field(declared, "FreeBalance"))
    End Sub

    <Fact>
    Public Sub PlaceHold_LeavesFreeBalanceLessTheHold()
        Dim reply As XmlDocument = Hold(4, NewRef(), "2002002", "1000")
        Assert.Equal("S", Field(reply, "Status"))
        ' The account starts at 10000, so a hold of 1000 leaves 10000 − 1000 = 9000.00 free.
        Assert.Equal("9000.00", Field(Balance("2002002"), "FreeBalance"))
    End Sub

    <Fact>
    Public Sub ModifyHold_SendsTheSignAndTheDifference()
        ' Account, new total against a hold of 1000, marker and amount sent, free balance after.
        For Each c As String() In {New String() {"2002003", "1500", "P", "500", "8500.00"}, New String() {"2002004", "800", "N", "200", "9200.00"}}
            Dim refNo As String = NewRef()
            Dim requestId As Integer
            Hold(4, refNo, c(0), "1000")
            Dim reply As XmlDocument = Hold(26, refNo, c(0), c(1), requestId)
            Assert.Equal("INT_Response_AccountHoldModify", reply.DocumentElement.Name)
            Assert.Equal("S", Field(reply, "Status"))
            ' StartsWith is used because only the first character of PrivateUse125 carries the
            ' sign.
            Assert.StartsWith(c(2), SentField(requestId, "PrivateUse125"))
            Assert.Equal(c(3), SentField(requestId, "AmountTransaction"))
            Assert.Equal(c(4), Field(Balance(c(0)), "FreeBalance"))
        Next
    End Sub

    <Fact>
    Public Sub ReleaseHold_SendsTheLatestSuccessfulAmount()
        Dim refNo As String = NewRef()
        Dim requestId As Integer
        Hold(4, refNo, "2002005", "1000")
        Hold(26, refNo, "2002005", "1500")
        ' 99999 is more than the free balance, so this modify is declined; the release below must
        ' still send 1500, the last successful total, and not 99999 or the first 1000.
        Assert.Equal("F", Field(Hold(26, refNo, "2002005", "99999"), "Status"))
        Dim reply As XmlDocument = Hold(5, refNo, "2002005", , requestId)
        Assert.Equal("INT_Response_SetAccountUnHold", reply.DocumentElement.Name)
        Assert.Equal("S", Field(reply, "Status"))
        Assert.StartsWith("N", SentField(requestId, "PrivateUse125"))
        Assert.Equal("1500", SentField(requestId, "AmountTransaction"))
        Assert.Equal("10000.00", Field(Balance("2002005"), "FreeBalance"))
    End Sub

    <Fact>
    Public Sub BalanceTransfer_MovesTheAmount()
        Dim entries As String = ""
        ' The Dr entry debits 2002008 and the Cr entry credits 2002009 by 2500 each, so from 10000
        ' they end at 7500.00 and 12500.00.
        For Each entry As String() In {New String() {"Dr", "2002008"}, New String() {"Cr", "2002009"}}
            entries &= "<CrDr><Type>" & entry(0) & "</Type><TxnAmountFCY>2500</TxnAmountFCY><AccountNo>" & entry(1) & "</AccountNo><TxnCurr>INR</TxnCurr>" &
                "<TransactionCode>203</TransactionCode><ExchRate>1</ExchRate><Narration>Test</Narration><PlCategory>1</PlCategory>" &
                "<ProductCategory>LOAN</ProductCategory><AccountOfficer>1</AccountOfficer><TxnAmount>2500</TxnAmount></CrDr>"
        Next
        Dim reply As XmlDocument = Run(6, "<Root><Data><CustID>C1</CustID><Orderno>" & NewRef() & "</Orderno><settlementdate>20261224</settlementdate>" &
                                          "<TxnCode>203</TxnCode><BookingDate>20261224</BookingDate>" & entries & "</Data></Root>")
        Assert.Equal("INT_Response_SetBalanceTransfer", reply.DocumentElement.Name)
        Assert.Equal("S", Field(reply, "Status"))
        Assert.Equal("7500.00", Field(Balance("2002008"), "FreeBalance"))
        Assert.Equal("12500.00", Field(Balance("2002009"), "FreeBalance"))
    End Sub

    <Fact>
    Public Sub UnknownMode_GivesInvalidInterfaceError()
        Dim reply As XmlDocument = Run(99, "<Root><Data><AccountNo>2002001</AccountNo></Data></Root>")
        ' With an unknown mode the response name has nothing after its prefix.
        Assert.Equal("INT_Response_", reply.DocumentElement.Name)
        Assert.Equal("F", Field(reply, "Status"))
        Assert.Equal("You are calling invalid Interface.", Field(reply, "ErrorDesc"))
    End Sub

    <Fact>
    Public Sub BankDecline_GivesStatusFWithStoredText()
        ' 9999998 is not in accounts.csv, so the bank answers 114; 600 is more than the free
        ' balance of 2002007, so it answers 116, and each ErrorDesc is the text stored for that
        ' code.
        Dim unknown As XmlDocument = Balance("9999998")
        Assert.Equal("F", Field(unknown, "Status"))
        Assert.Equal("No such account.", Field(unknown, "ErrorDesc"))
        Dim tooMuch As XmlDocument = Hold(4, NewRef(), "2002007", "600")
        Assert.Equal("F", Field(tooMuch, "Status"))
        Assert.Equal("Insufficient funds.", Field(tooMuch, "ErrorDesc"))
    End Sub

    <Fact>
    Public Sub ServiceFailure_GivesCommunicationFailedStatusF()
        ' The variable is process-wide, so it is restored in Finally; otherwise every later test
        ' would call the unreachable port too.
        Dim saved As String = Environment.GetEnvironmentVariable("FINWS_SERVICE_URL")
        Try
            Environment.SetEnvironmentVariable("FINWS_SERVICE_URL", "http://localhost:18099/finws/")
            Dim reply As XmlDocument = Balance("2002001")
            Assert.Equal("F", Field(reply, "Status"))
            Assert.Contains("18099", Field(reply, "ErrorDesc"))
        Finally
            Environment.SetEnvironmentVariable("FINWS_SERVICE_URL", saved)
        End Try
        Dim rejected As XmlDocument = Hold(4, NewRef(), "2002010", "lots")
        Assert.Equal("F", Field(rejected, "Status"))
        Assert.Contains("400", Field(rejected, "ErrorDesc"))
    End Sub

    <Fact>
    Public Sub Request_SavesBothTextsAndStamps()
        Dim requestId As Integer
        Dim reply As XmlDocument = Hold(4, NewRef(), "2002011", "100", requestId)
        ' The STAN is the Request_Id padded with zeros to 12 digits: id 42 gives 000000000042.
        Assert.Equal(requestId.ToString().PadLeft(12, "0"c), SentField(requestId, "STAN"))
        Assert.Equal("2002011", SentField(requestId, "ExtendedPAN"))
        ' The send time is formatted yyyyMMddHHmmss and must fall within the last minute.
        Dim sentAt As Date = Date.ParseExact(SentField(requestId, "DateTimeLocalTransaction"), "yyyyMMddHHmmss", Nothing)
        Assert.InRange(Date.Now - sentAt, TimeSpan.Zero, TimeSpan.FromMinutes(1))
        Assert.Equal(reply.InnerXml, SavedText(requestId, 1))
        Using con As New NpgsqlConnection(PgConnection)
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT Status, Request_ProcessTime <= Request_CompleteTime FROM IntegraRequest WHERE Request_Id = @id", con)
                cmd.Parameters.AddWithValue("id", requestId)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    Assert.True(reader.Read())
                    ' A finished request must end with status 3, and its processing stamp must not
                    ' be later than its completion stamp.
                    Assert.Equal(3, reader.GetInt32(0))
                    Assert.True(reader.GetBoolean(1))
                End Using
            End Using
        End Using
    End Sub

End Class
