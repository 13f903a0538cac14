' Turns a caller's XML request into a flat field-per-element message for the core-banking web
' service, sends it through clsFinnacleWSConnector, and maps the reply into an INT_Response_
' document with a Status of S or F and an ErrorDesc. RequesXmlTransformation is the entry point:
' it stamps the start, loads the per-interface default parameters from the database into a shared
' field, and lets one CreateRequestDataBlock method fill an empty XmlDocument. It then saves the
' outgoing text and hands it to GetResponseFromFinWSByInterfaceName, which calls the service and
' the FinWSRespToIntegraRes method for the same mode. The builders read the instance fields
' iTxnRefNum and xmlFinacleDefaultParam, so they depend on RequesXmlTransformation having set both
' for the current request. Exceptions from the send or from the reply mapping are caught and
' turned into error documents by GenerateErrorXml, while failures while building the request are
' logged and rethrown.
Imports System.Xml
Imports CommonLib
Imports FinnacleWSConnector
Imports System.Xml.XPath
Public Class clsFinnacleWSXMLtransformation

    Public Enum DeploymentMode
        Stub = 0
        Testing = 1
        Production = 2
    End Enum

    Public Enum Interface_Name
        AccountBalance = 3
        AccountHold = 4
        AccountUnHold = 5
        AccountBalanceTransfer = 6
        AccountHoldModify = 26
    End Enum

    ''' <summary>
    ''' Text of the stored-procedure call most recently built by a database helper in this class;
    ''' each helper overwrites it before running, so it carries no meaning from one call to the
    ''' next.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Each database helper replaces this with a new NewDal before running its query.
    ''' </summary>
    Dim objDal As NewDal
    ''' <summary>
    ''' Request id of the call in progress, set by RequesXmlTransformation before any builder runs.
    ''' Every builder zero-pads it into the STAN field, so a builder reached without that step would
    ''' send whatever id the previous request left here, or 0 on a new instance.
    ''' </summary>
    Dim iTxnRefNum As Integer

    ''' <summary>
    ''' Records status stamps and saves the request and reply texts; RequesXmlTransformation
    ''' replaces this instance at the start of every call.
    ''' </summary>
    Dim objclsDBUpdate As New clsDBUpdate

    ''' <summary>
    ''' Default-parameter document for the interface being processed, loaded by
    ''' GetDefaultParametersXML just before the matching builder runs. Builders read tags with
    ''' GetElementsByTagName(...)(0), which yields Nothing for an absent tag, so every tag a builder
    ''' names must exist here or the InnerText access throws.
    ''' </summary>
    Dim xmlFinacleDefaultParam As System.Xml.XmlDocument

    ''' <summary>This is Common function on integra call this function for request and response mapping between Integra and Every interface of FinWS<PARAM name="xmlDocintegraRequest"></PARAM><PARAM name="iInterface_Mode"></PARAM><PARAM name="iRequest_Id"></PARAM><EXCEPTION cref="Exception("RequesXmlTransformation" + Err.Description)"></EXCEPTION>
    Public Function RequesXmlTransformation(ByVal xmlDocIntegraRequest As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As System.Xml.XmlDocument
        ' The steps run in a fixed order: stamp the start, build the request, save the outgoing
        ' text, send and map, stamp completion, save the reply. An exception escaping any step is
        ' logged and rethrown, so a failed build or database write leaves the request without its
        ' completion stamp or saved reply.
        Try
            objclsDBUpdate = New clsDBUpdate
            Dim objclsShared As New clsShared()

            ' Stamps the start of processing with status 2 before any other work, so a request
            ' that fails later still has a recorded start time.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 2, "Request_ProcessTime") '	Processing Stating Time
            Dim xmlDocFinWSReq As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            Dim xmlDocIntegraResp As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            Dim blnSucceed As Boolean = True
            ' This must be set before a builder runs, because each builder pads it into the STAN
            ' field. Example: request id 4521 with STANLen 12 gives 000000004521.
            iTxnRefNum = iRequest_Id

            ' Each known mode first loads its own default parameters and then fills the
            ' still-empty xmlDocFinWSReq with a single XML root. The order matters because every
            ' builder reads xmlFinacleDefaultParam, and the document must be empty because a
            ' second root element is not allowed.
            Select Case iInterface_Mode
                Case Interface_Name.AccountBalance
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    CreateRequestDataBlockAccountBalanceXml(xmlDocFinWSReq, xmlDocIntegraRequest)
                Case Interface_Name.AccountHold
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    CreateRequestDataBlockAccountHoldXml(xmlDocFinWSReq, xmlDocIntegraRequest)
                Case Interface_Name.AccountHoldModify
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    CreateRequestDataBlockAccountHoldModifyXml(xmlDocFinWSReq, xmlDocIntegraRequest)
                Case Interface_Name.AccountUnHold
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    CreateRequestDataBlockAccountUnHoldXml(xmlDocFinWSReq, xmlDocIntegraRequest)

                ' The transfer mode uses the auto-authorization builder, which reads a set of CrDr
                ' entries instead of a single AccountNo.
                Case Interface_Name.AccountBalanceTransfer
                    xmlFinacleDefaultParam = GetDefaultParametersXML(iInterface_Mode)

                    CreateRequestDataBlockAutoAuthorizationEntriesXml(xmlDocFinWSReq, xmlDocIntegraRequest)

                ' An unknown mode skips both the parameter load and the send; blnSucceed sends the
                ' code below to the invalid-interface error.
                Case Else
                    blnSucceed = False
            End Select


            ' Receives a reparsed copy of the outgoing request; the connector is given this copy
            ' rather than the built document.
            Dim xmlFinalFinWSReq As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            If blnSucceed Then
                ' From here on the request built above is handled as text.
                Dim strFinwsReqXml = xmlDocFinWSReq.InnerXml
                ' Adds the xsi prefix to any schemaLocation= text in the serialized request before
                ' it is logged and reparsed.
                strFinwsReqXml = strFinwsReqXml.Replace("schemaLocation=", "xsi:schemaLocation=")
                Dim strPCIsusceptibleParam = ""
                ' The copy saved to the database is the string UpdateSecureParamInCoreBankingReq
                ' returns. The document actually sent is reloaded from strFinwsReqXml, the text as
                ' it was before this call.
                Dim sFinwsReqXml = objclsShared.UpdateSecureParamInCoreBankingReq(strFinwsReqXml, strPCIsusceptibleParam)
                ' Saved as record type 2, the outgoing bank message; the reply to the caller is
                ' saved later as type 1 under the same request id.
                objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 2, sFinwsReqXml)

                xmlFinalFinWSReq.LoadXml(strFinwsReqXml)
                ' GetResponseFromFinWSByInterfaceName catches communication and mapping exceptions
                ' and returns error documents for them, so this line normally yields a document
                ' rather than throwing.
                xmlDocIntegraResp = GetResponseFromFinWSByInterfaceName(xmlFinalFinWSReq, xmlDocIntegraRequest, iInterface_Mode, iRequest_Id)
            Else
                ' The error code is empty, but GenerateErrorXml uses this message directly because
                ' it is longer than two characters.
                xmlDocIntegraResp = GenerateErrorXml(iInterface_Mode, "", "You are calling invalid Interface.")
            End If
            ' Completion is stamped with status 3 and the reply saved as type 1 on both the normal
            ' and the invalid-interface paths.
            objclsDBUpdate.UpdateRequestStatusByReqId(iRequest_Id, 3, "Request_CompleteTime") '	Processing Completed Time
            objclsDBUpdate.SaveRequestResponseXML(iRequest_Id, 1, xmlDocIntegraResp.InnerXml)
            Return xmlDocIntegraResp
        Catch ex As Exception
            ' The log entry gets the stack trace, Err.Number, message and source; the exception is
            ' then rethrown, so callers see the failure rather than an error document.
            Call clsWriteErrorLog.WriteLogFilethrd("Error - RequesXmlTransformation: ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, , , )
            Throw ex
        End Try
    End Function

    ''' <summary>This function is used for create main "Globus" node as root Header in Finws Request<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception("CreateRequestHeaderBlockXml" + Err.Description)"></EXCEPTION></summary>
    Private Function CreateRequestHeaderBlockXml(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlElement
        ' Writes a Globus root with namespace and schema-location attributes and an empty
        ' ofsmlHeader into the given document, which must therefore have no root yet. The returned
        ' serviceRequest element belongs to the same document but is not attached, so the caller
        ' has to append it wherever it belongs.
        Try

            Dim rootNode = xmlDocfinwsRequest.CreateElement("Globus")
            xmlDocfinwsRequest.appendChild(rootNode)
            rootNode.setAttribute("xsi:schemaLocation", "http://www.temenos.com/GLOBUS/OFSML/120 ..\xsd\ofsml12.xsd")
            rootNode.setAttribute("xmlns", "http://www.temenos.com/GLOBUS/OFSML/120")
            rootNode.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            Dim hdrNode As XmlElement = xmlDocfinwsRequest.CreateElement("ofsmlHeader")
            ' DocumentElement is the Globus root appended above, so ofsmlHeader becomes its first
            ' child.
            xmlDocfinwsRequest.DocumentElement.AppendChild(hdrNode)


            Dim strRequestId = GenerateFinWSRequestId(iTxnRefNum)


            Dim serviceReqNode = xmlDocfinwsRequest.CreateElement("serviceRequest")

            Return serviceReqNode

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>This function is used for maping the Account Balance Parameters from Integra to Finws Request XML<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function CreateRequestDataBlockAccountBalanceXml(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean

        ' Produces one flat XML root whose child elements come in a fixed order: codes copied from
        ' the default parameters, the padded STAN, the local time and dates, the account number as
        ' ExtendedPAN, and the fixed-width AcID1. It returns True on completion, and any failure
        ' is thrown back to RequesXmlTransformation.
        Try

    
            Dim BankrootNode = xmlDocfinwsRequest.CreateElement("XML")
            xmlDocfinwsRequest.appendChild(BankrootNode)


            Dim primaryAcctNo = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            ' STANLen must parse as a 16-bit integer. If the request id already has at least that
            ' many digits, PadLeft leaves it unchanged, so the field can be longer than STANLen.
            Dim strSTAN As String = iTxnRefNum.ToString.PadLeft(Convert.ToInt16(xmlFinacleDefaultParam.GetElementsByTagName("STANLen")(0).InnerText), "0")
            Dim strAcID1 = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidPrefix")(0).InnerText
            ' AcID1 is made of three fixed-width blocks: the bank prefix padded with spaces to
            ' AcctIdBankidLen, the branch prefix padded to AcctIdBranchLen, then the account
            ' number padded to AcctIdLen. Example: prefix 01 with length 4, branch 22 with length
            ' 4 and account 12345 with length 10 give 01, two spaces, 22, two spaces, 12345 and
            ' five spaces, 18 characters in all. Each configured length must be at least the
            ' length of its value, because a negative count makes New String throw.
            strAcID1 = strAcID1 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidPrefix")(0).InnerText)))
            strAcID1 = strAcID1 & xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchPrefix")(0).InnerText
            strAcID1 = strAcID1 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchPrefix")(0).InnerText)))
            strAcID1 = strAcID1 & primaryAcctNo
            strAcID1 = strAcID1 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdLen")(0).InnerText) - Len(primaryAcctNo)))

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "TransactionType", xmlFinacleDefaultParam.GetElementsByTagName("TransactionType")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType1", xmlFinacleDefaultParam.GetElementsByTagName("AccountType1")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType2", xmlFinacleDefaultParam.GetElementsByTagName("AccountType2")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "STAN", strSTAN)
            ' The transaction time and the settlement and capture dates come from the server clock
            ' at build time, not from the incoming request.
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateTimeLocalTransaction", Date.Now.ToString("yyyyMMddHHmmss"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateSettlement", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateCapture", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "FunctionCode", xmlFinacleDefaultParam.GetElementsByTagName("FunctionCode")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcquirerID", xmlFinacleDefaultParam.GetElementsByTagName("AcquirerID")(0).InnerText)
            ' ExtendedPAN carries the account number exactly as read from the request, while AcID1
            ' carries the padded composite built above.
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "ExtendedPAN", primaryAcctNo)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcID1", strAcID1)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DCCID", xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText)


            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>This function is used for maping the AccountHold Parameters from Integra to Finws Request XML<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function CreateRequestDataBlockAccountHoldXml(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        ' Uses the same field layout as the balance request, except that AcID1 is dropped and
        ' AmountTransaction and a PrivateUse125 field marked P are added. RefNo and CustID are
        ' also read from the request, and GetSingleNodeTextbyNodePath throws on a missing node, so
        ' both must be present.
        Try
            Dim refNo As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/RefNo")
            Dim CustomerId As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/CustID")

            Dim primaryAcctNo = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            ' The amount is passed through as the request's text, with no parsing or reformatting.
            Dim Amount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Amount")
            Dim strSTAN As String = iTxnRefNum.ToString.PadLeft(Convert.ToInt16(xmlFinacleDefaultParam.GetElementsByTagName("STANLen")(0).InnerText), "0")
            ' PrivateUse125 is a one-letter marker, then DCCID/Reasoncode padded with spaces to
            ' PUPart1Len, then Reasoncode again padded to PUReasonCodeLen, then today's date as
            ' yyyyMMdd. Example: DCCID AB, Reasoncode R1, PUPart1Len 8 and PUReasonCodeLen 4 give
            ' P, AB/R1, three spaces, R1, two spaces and the eight date digits, 1 + 8 + 4 + 8 = 21
            ' characters. The marker is not counted in PUPart1Len.
            Dim strPrivateUse125 = "P"
            strPrivateUse125 = strPrivateUse125 & xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText & "/" & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText
            ' Both padding counts must be zero or more; a DCCID/Reasoncode or Reasoncode longer
            ' than its configured length makes New String throw.
            strPrivateUse125 = strPrivateUse125 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("PUPart1Len")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText & "/" & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText)))
            strPrivateUse125 = strPrivateUse125 & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText
            strPrivateUse125 = strPrivateUse125 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("PUReasonCodeLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText)))
            strPrivateUse125 = strPrivateUse125 & Date.Now.ToString("yyyyMMdd")


            ' The root is appended only after every field value has been computed, so a missing
            ' parameter tag fails before the document is touched.
            Dim BankrootNode = xmlDocfinwsRequest.CreateElement("XML")
            xmlDocfinwsRequest.appendChild(BankrootNode)

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "TransactionType", xmlFinacleDefaultParam.GetElementsByTagName("TransactionType")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType1", xmlFinacleDefaultParam.GetElementsByTagName("AccountType1")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType2", xmlFinacleDefaultParam.GetElementsByTagName("AccountType2")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "STAN", strSTAN)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateTimeLocalTransaction", Date.Now.ToString("yyyyMMddHHmmss"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateSettlement", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateCapture", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "FunctionCode", xmlFinacleDefaultParam.GetElementsByTagName("FunctionCode")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcquirerID", xmlFinacleDefaultParam.GetElementsByTagName("AcquirerID")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AmountTransaction", Amount)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "ExtendedPAN", primaryAcctNo)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "PrivateUse125", strPrivateUse125)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DCCID", xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText)


            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>This function is used for maping the AccountHold Update Parameters from Integra to Finws Request XML<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function CreateRequestDataBlockAccountHoldModifyXml(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        ' Sends the change between the requested hold amount and the hold previously stored for
        ' TransactionId as an adjustment. AmountTransaction carries the size of the change and the
        ' PrivateUse125 marker carries its direction; otherwise the layout matches the hold
        ' request.
        Try
            Dim transactionId As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TransactionId")

            Dim primaryAcctNo = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")


            Dim Amount = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Amount")
            ' The stored hold is looked up by TransactionId, not by RefNo. The request's Amount
            ' text must convert with Convert.ToDecimal under the current culture.
            Dim PreviousHoldAmt = GetPreviousHoldAmount(transactionId)
            Dim ModifiedAmount As Decimal = Convert.ToDecimal(Amount) - PreviousHoldAmt
            Dim strSTAN As String = iTxnRefNum.ToString.PadLeft(Convert.ToInt16(xmlFinacleDefaultParam.GetElementsByTagName("STANLen")(0).InnerText), "0")
            Dim strPrivateUse125 As String
            ' Example: a new amount of 1500 against a previous 1000 gives +500 and marker P; a new
            ' 800 against 1000 gives -200 and marker N. A zero difference also takes the N branch
            ' and is sent as amount 0.
            If ModifiedAmount > 0 Then
                strPrivateUse125 = "P"

            Else
                strPrivateUse125 = "N"

            End If
            ' From here the sign lives only in the marker, so AmountTransaction is never negative.
            ModifiedAmount = Math.Abs(ModifiedAmount)


            strPrivateUse125 = strPrivateUse125 & xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText & "/" & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText
            strPrivateUse125 = strPrivateUse125 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("PUPart1Len")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText & "/" & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText)))
            strPrivateUse125 = strPrivateUse125 & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText
            strPrivateUse125 = strPrivateUse125 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("PUReasonCodeLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText)))
            strPrivateUse125 = strPrivateUse125 & Date.Now.ToString("yyyyMMdd")


            Dim BankrootNode = xmlDocfinwsRequest.CreateElement("XML")
            xmlDocfinwsRequest.appendChild(BankrootNode)

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "TransactionType", xmlFinacleDefaultParam.GetElementsByTagName("TransactionType")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType1", xmlFinacleDefaultParam.GetElementsByTagName("AccountType1")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType2", xmlFinacleDefaultParam.GetElementsByTagName("AccountType2")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "STAN", strSTAN)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateTimeLocalTransaction", Date.Now.ToString("yyyyMMddHHmmss"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateSettlement", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateCapture", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "FunctionCode", xmlFinacleDefaultParam.GetElementsByTagName("FunctionCode")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcquirerID", xmlFinacleDefaultParam.GetElementsByTagName("AcquirerID")(0).InnerText)
            ' CStr formats the Decimal with the current culture and keeps its scale, so 1500.00
            ' minus 1000 is sent as 500.00.
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AmountTransaction", CStr(ModifiedAmount))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "ExtendedPAN", primaryAcctNo)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "PrivateUse125", strPrivateUse125)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DCCID", xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText)


            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>This function is used for maping the AccountUnHold Parameters from Integra to Finws Request XML<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function CreateRequestDataBlockAccountUnHoldXml(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        ' Releases a hold by sending the full amount stored for the request's RefNo, with marker
        ' N. The field layout matches the hold request, and no amount is read from the request
        ' itself.
        Try
            Dim refNo As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/RefNo")

            Dim primaryAcctNo = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/AccountNo")
            ' The amount comes from the database rather than the request, and CStr formats it with
            ' the current culture.
            Dim Amount As String = CStr(GetPreviousHoldAmount(refNo))
            Dim strSTAN As String = iTxnRefNum.ToString.PadLeft(Convert.ToInt16(xmlFinacleDefaultParam.GetElementsByTagName("STANLen")(0).InnerText), "0")


            ' The marker is fixed as N here, whereas the hold builder always uses P and the modify
            ' builder chooses by the sign of the change.
            Dim strPrivateUse125 = "N"
            strPrivateUse125 = strPrivateUse125 & xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText & "/" & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText
            strPrivateUse125 = strPrivateUse125 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("PUPart1Len")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText & "/" & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText)))
            strPrivateUse125 = strPrivateUse125 & xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText
            strPrivateUse125 = strPrivateUse125 & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("PUReasonCodeLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("Reasoncode")(0).InnerText)))
            strPrivateUse125 = strPrivateUse125 & Date.Now.ToString("yyyyMMdd")

            Dim BankrootNode = xmlDocfinwsRequest.CreateElement("XML")
            xmlDocfinwsRequest.appendChild(BankrootNode)

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "TransactionType", xmlFinacleDefaultParam.GetElementsByTagName("TransactionType")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType1", xmlFinacleDefaultParam.GetElementsByTagName("AccountType1")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType2", xmlFinacleDefaultParam.GetElementsByTagName("AccountType2")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "STAN", strSTAN)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateTimeLocalTransaction", Date.Now.ToString("yyyyMMddHHmmss"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateSettlement", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateCapture", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "FunctionCode", xmlFinacleDefaultParam.GetElementsByTagName("FunctionCode")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcquirerID", xmlFinacleDefaultParam.GetElementsByTagName("AcquirerID")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AmountTransaction", Amount)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "ExtendedPAN", primaryAcctNo)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "PrivateUse125", strPrivateUse125)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DCCID", xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText)


            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>This function is used for maping the AutoAuthorizationEntries Parameters from Integra to Finws Request XML<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function CreateRequestDataBlockAutoAuthorizationEntriesXml(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument) As Boolean
        ' Gathers the request's CrDr entries into one set of Cr-prefixed values and one set of
        ' Dr-prefixed values, then sends the common header fields with both account numbers, the
        ' amount and the currency. CustID, Orderno, settlementdate, TxnCode and BookingDate are
        ' read with GetSingleNodeTextbyNodePath, which throws on a missing node, so each must be
        ' present.
        Try

            Dim CustomerId As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/CustID")
            Dim Orderno As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/Orderno")
            Dim settlementdate As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/settlementdate")
            Dim TxnCode As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/TxnCode")
            Dim BookingDate As String = GetSingleNodeTextbyNodePath(xmlComeFromIntegra, "/Data/BookingDate")

            Dim strSTAN As String = iTxnRefNum.ToString.PadLeft(Convert.ToInt16(xmlFinacleDefaultParam.GetElementsByTagName("STANLen")(0).InnerText), "0")

            Dim CrTxnAmount As String = ""
            Dim CrTxnCurrency As String = ""
            Dim CrTxnAmountFCY As String = ""
            Dim CrAccountId As String = ""
            Dim CrTransactionCode As String = ""
            Dim CrExchRate As String = ""
            Dim CrNarration As String = ""
            Dim CrPLCategory As String = ""
            Dim CrProductCategory As String = ""
            Dim CrAccountOfficer As String = ""
            Dim DrTxnAmount As String = ""
            Dim DrTxnCurrency As String = ""
            Dim DrTxnAmountFCY As String = ""
            Dim DrAccountId As String = ""
            Dim DrTransactionCode As String = ""
            Dim DrExchRate As String = ""
            Dim DrNarration As String = ""
            Dim DrPLCategory As String = ""
            Dim DrProductCategory As String = ""
            Dim DrAccountOfficer As String = ""


            ' GetElementsByTagName finds CrDr elements at any depth of the request, in document
            ' order. With no entries every value stays an empty string, and the message goes out
            ' with empty account, amount and currency fields.
            Dim settleNodes As XmlNodeList = xmlComeFromIntegra.GetElementsByTagName("CrDr")
            For Each Item As XmlNode In settleNodes
                ' Type must be a child element of each entry; if it or any field read below is
                ' missing, the indexer returns Nothing and InnerText throws.
                Dim strEntryType As String = Item("Type").InnerText

                ' An entry whose Type is exactly Dr fills the Cr-prefixed variables, and every
                ' other Type, including lower-case dr, fills the Dr-prefixed ones. A later entry
                ' of the same kind overwrites an earlier one, so with several entries only the
                ' last of each kind is sent.
                Select Case strEntryType
                    Case "Dr"
                        CrTxnAmountFCY = Item("TxnAmountFCY").InnerText
                        CrAccountId = Item("AccountNo").InnerText
                        CrTxnCurrency = Item("TxnCurr").InnerText
                        CrTransactionCode = Item("TransactionCode").InnerText
                        CrExchRate = Item("ExchRate").InnerText
                        CrNarration = Item("Narration").InnerText
                        CrPLCategory = Item("PlCategory").InnerText
                        CrProductCategory = Item("ProductCategory").InnerText
                        CrAccountOfficer = Item("AccountOfficer").InnerText

                        CrTxnAmount = Item("TxnAmount").InnerText
                        CrTxnAmountFCY = Item("TxnAmountFCY").InnerText

                    Case Else '"debit"
                        DrTxnAmountFCY = Item("TxnAmountFCY").InnerText
                        DrAccountId = Item("AccountNo").InnerText
                        DrTxnCurrency = Item("TxnCurr").InnerText
                        DrTransactionCode = Item("TransactionCode").InnerText
                        DrExchRate = Item("ExchRate").InnerText
                        DrNarration = Item("Narration").InnerText
                        DrPLCategory = Item("PlCategory").InnerText
                        DrProductCategory = Item("ProductCategory").InnerText
                        DrAccountOfficer = Item("AccountOfficer").InnerText

                        DrTxnAmount = Item("TxnAmount").InnerText
                        DrTxnAmountFCY = Item("TxnAmountFCY").InnerText

                End Select
            Next

            ' Both composite ids use the bank, branch and account fixed-width layout of AcID1 in
            ' the balance request. The same rule applies: each configured length must cover its
            ' value or New String throws.
            Dim strAcID1Cr = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidPrefix")(0).InnerText
            strAcID1Cr = strAcID1Cr & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidPrefix")(0).InnerText)))
            strAcID1Cr = strAcID1Cr & xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchPrefix")(0).InnerText
            strAcID1Cr = strAcID1Cr & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchPrefix")(0).InnerText)))
            strAcID1Cr = strAcID1Cr & CrAccountId
            strAcID1Cr = strAcID1Cr & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdLen")(0).InnerText) - Len(CrAccountId)))

            Dim strAcID1Dr = xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidPrefix")(0).InnerText
            strAcID1Dr = strAcID1Dr & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBankidPrefix")(0).InnerText)))
            strAcID1Dr = strAcID1Dr & xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchPrefix")(0).InnerText
            strAcID1Dr = strAcID1Dr & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchLen")(0).InnerText) - Len(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdBranchPrefix")(0).InnerText)))
            strAcID1Dr = strAcID1Dr & DrAccountId
            strAcID1Dr = strAcID1Dr & New String(" "c, CInt(CDbl(xmlFinacleDefaultParam.GetElementsByTagName("AcctIdLen")(0).InnerText) - Len(DrAccountId)))


            ' The root is appended only after all entries and ids have been worked out, so a bad
            ' entry fails before the document changes.
            Dim BankrootNode = xmlDocfinwsRequest.CreateElement("XML")
            xmlDocfinwsRequest.appendChild(BankrootNode)

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "TransactionType", xmlFinacleDefaultParam.GetElementsByTagName("TransactionType")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType1", xmlFinacleDefaultParam.GetElementsByTagName("AccountType1")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AccountType2", xmlFinacleDefaultParam.GetElementsByTagName("AccountType2")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "STAN", strSTAN)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateTimeLocalTransaction", Date.Now.ToString("yyyyMMddHHmmss"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateSettlement", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DateCapture", Date.Now.ToString("yyyyMMdd"))
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "FunctionCode", xmlFinacleDefaultParam.GetElementsByTagName("FunctionCode")(0).InnerText)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcquirerID", xmlFinacleDefaultParam.GetElementsByTagName("AcquirerID")(0).InnerText)

            ' AcID1, AmountTransaction and TransactionCurrencyCode come from the entry typed Dr
            ' and AcID2 from the other entry; the account numbers are sent as read from the
            ' request.
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcID1", CrAccountId)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AcID2", DrAccountId)

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "AmountTransaction", CrTxnAmount)
            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "TransactionCurrencyCode", CrTxnCurrency)

            Call AddXMLNode(xmlDocfinwsRequest, BankrootNode, "DCCID", xmlFinacleDefaultParam.GetElementsByTagName("DCCID")(0).InnerText)

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>This function is used for call the FinWs Webservice from Bank To Every interface of FinWS and call the mapping function between Finws and Integra<PARAM name="xmlDocfinwsRequest"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><PARAM name="iRequest_Id"></PARAM><EXCEPTION cref="Exception("GetResponseFromFinWSByInterfaceName" + Err.Description)"></EXCEPTION></summary>
    Private Function GetResponseFromFinWSByInterfaceName(ByVal xmlDocfinwsRequest As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer, ByVal iRequest_Id As Integer) As System.Xml.XmlDocument
        ' Sends the prepared request through a new clsFinnacleWSConnector, then passes the reply
        ' together with the original request to the mapper for the same mode. A mode outside the
        ' five cases returns an empty XmlDocument, but RequesXmlTransformation never reaches this
        ' method with such a mode.
        Dim xmlDocFinWSResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim xmlDocIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()

        Dim FinWSObj = New clsFinnacleWSConnector()
        'This function is Used for Calling the Wcf method for every interface of FinwS.
        Try
            Select Case iInterface_Mode
                Case Interface_Name.AccountBalance
                    xmlDocFinWSResponse = FinWSObj.GetFinWSResponse(xmlDocfinwsRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraResponse = FinWSRespToIntegraResAccountBalance(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)
                Case Interface_Name.AccountHold
                    xmlDocFinWSResponse = FinWSObj.GetFinWSResponse(xmlDocfinwsRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraResponse = FinWSRespToIntegraResAccountHold(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.AccountHoldModify
                    xmlDocFinWSResponse = FinWSObj.GetFinWSResponse(xmlDocfinwsRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraResponse = FinWSRespToIntegraResAccountHoldModify(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.AccountUnHold
                    xmlDocFinWSResponse = FinWSObj.GetFinWSResponse(xmlDocfinwsRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraResponse = FinWSRespToIntegraResAccountUnHold(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)

                Case Interface_Name.AccountBalanceTransfer
                    xmlDocFinWSResponse = FinWSObj.GetFinWSResponse(xmlDocfinwsRequest, xmlComeFromIntegra, iInterface_Mode, iRequest_Id)
                    xmlDocIntegraResponse = FinWSRespToIntegraResAccountBalanceTransfer(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)

            End Select

            Return xmlDocIntegraResponse

        Catch ex As FinnacleWSConnectorException
            ' A connector-specific failure is reported with the communication-failed code, and the
            ' inner exception's message becomes the custom text, which GenerateErrorXml uses when
            ' it is longer than two characters.
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode, ex.InnerException.Message)

        Catch ex As Exception
            ' Any other exception becomes the generic communication-failed error, with the
            ' description taken from the database and no further detail.
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeCommunicationFailed
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
    End Function

    ''' <summary>This function is used for Finws Response and map it to Integra Response according to FinWS Interface_Name AccountBalance<PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResAccountBalance(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        ' Builds INT_Response_GetAccountBalance with Header/ExtendedData set to No and a Data
        ' element. On success Data gets the customer, account, currency and balance; otherwise it
        ' holds only Status F and the error text. Any exception while reading the reply, such as a
        ' missing node or a short AdditionalPrivateData string, discards the partial document and
        ' returns a transformation error instead.
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Dim integraRootNodeName As String = CreateRootElementForIntegraResponse(xmlIntegraResponse, iInterface_Mode)
            Dim integraRootElement = xmlIntegraResponse.CreateElement(integraRootNodeName)
            xmlIntegraResponse.AppendChild(integraRootElement)
            Dim Header = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Header", "")
            Call AddXMLNode(xmlIntegraResponse, Header, "ExtendedData", "No")
            Dim Data = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Data", "")
            Dim ErrorDesc As String = ""
            ' The description is looked up for the first ActionCode whether or not the call
            ' succeeded, so a successful reply also carries the text stored for its code. InnerXml
            ' is used, so the code is passed on as raw markup text.
            Dim nodeList = xmlDocFinWSResponse.GetElementsByTagName("ActionCode")
            If nodeList.Count > 0 Then
                ErrorDesc = GetErrorDescByRespCode(nodeList.Item(0).InnerXml)
            End If
            Dim FINWS_Status = GetStatusFinWSResponse(iInterface_Mode, xmlDocFinWSResponse)
            ' GetStatusFinWSResponse returns a Char, which Visual Basic compares here with the
            ' one-letter string S.
            If FINWS_Status = "S" Then
                ' CustId and AccountNo are echoed from the original request, matched by tag name
                ' anywhere in it; tag names are case-sensitive.
                Dim CustomerId As String = xmlComeFromIntegra.GetElementsByTagName("CustId").Item(0).InnerText
                Dim accountno As String = xmlComeFromIntegra.GetElementsByTagName("AccountNo").Item(0).InnerText
                ' AdditionalPrivateData is read by fixed offsets: the currency at 85 for 3
                ' characters, and 17-character signed amounts at 18 and 52. The text must be at
                ' least 88 characters long, otherwise Substring throws and the catch returns an
                ' error document.
                Dim Currency As String = xmlDocFinWSResponse.GetElementsByTagName("AdditionalPrivateData").Item(0).InnerText.Substring(85, 3)
                Dim BookedBalance As String = xmlDocFinWSResponse.GetElementsByTagName("AdditionalPrivateData").Item(0).InnerText.Substring(18, 17)
                Dim FreeBalance As String = xmlDocFinWSResponse.GetElementsByTagName("AdditionalPrivateData").Item(0).InnerText.Substring(52, 17)
                Dim AccountUsable As String = "Y"

                BookedBalance = BookedBalance.Replace("+", "")
                FreeBalance = FreeBalance.Replace("+", "")
                ' Amounts arrive with no decimal point and two implied decimals. Example:
                ' +0000000000012345 loses its plus sign, leaving 16 digits, and a point is
                ' inserted before the last two to give 00000000000123.45, which Convert.ToDecimal
                ' turns into 123.45. A minus sign is kept, so a negative balance parses as
                ' negative.
                BookedBalance = BookedBalance.Insert(BookedBalance.Trim().Length - 2, ".")
                FreeBalance = FreeBalance.Insert(FreeBalance.Trim().Length - 2, ".")
                ' The value written to FreeBalance is this converted free-balance slice.
                ' Convert.ToDecimal uses the current culture, which has to read the inserted point
                ' as the decimal separator.
                Dim Amount As String = CStr(Convert.ToDecimal(FreeBalance))
                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "S")
                ' On success ErrorDesc and the echoed values are trimmed; the failure branch
                ' writes ErrorDesc exactly as returned.
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc.Trim())
                Call AddXMLNode(xmlIntegraResponse, Data, "CustID", CustomerId.Trim())
                Call AddXMLNode(xmlIntegraResponse, Data, "AccountNo", accountno.Trim())
                Call AddXMLNode(xmlIntegraResponse, Data, "Currency", Currency.Trim())
                Call AddXMLNode(xmlIntegraResponse, Data, "FreeBalance", Amount)
                Call AddXMLNode(xmlIntegraResponse, Data, "AccountUsable", AccountUsable.Trim())
            Else
                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "F")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
            End If

        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
        Return xmlIntegraResponse
    End Function

    ''' <summary>This function is used for Finws Response and map it to Integra Response according to FinWS Interface_Name AccountHold<PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResAccountHold(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        ' Uses the same envelope as the balance mapper, with root INT_Response_SetAccountHold. On
        ' success the reply must contain a STAN, or the lookup throws and the catch returns a
        ' transformation error. RefNo is a new random GUID on each success, not a value taken from
        ' the bank reply.
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Dim integraRootNodeName As String = CreateRootElementForIntegraResponse(xmlIntegraResponse, iInterface_Mode)
            Dim integraRootElement = xmlIntegraResponse.CreateElement(integraRootNodeName)
            xmlIntegraResponse.AppendChild(integraRootElement)
            Dim Header = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Header", "")
            Call AddXMLNode(xmlIntegraResponse, Header, "ExtendedData", "No")
            Dim Data = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Data", "")
            Dim ErrorDesc As String = ""
            Dim nodeList = xmlDocFinWSResponse.GetElementsByTagName("ActionCode")
            If nodeList.Count > 0 Then
                ErrorDesc = GetErrorDescByRespCode(nodeList.Item(0).InnerXml)
            End If
            Dim FINWS_Status = GetStatusFinWSResponse(iInterface_Mode, xmlDocFinWSResponse)
            If FINWS_Status = "S" Then
                Dim TXNID As String = xmlDocFinWSResponse.GetElementsByTagName("STAN").Item(0).InnerText


                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "S")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
                Call AddXMLNode(xmlIntegraResponse, Data, "RefNo", System.Guid.NewGuid.ToString())

            Else
                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "F")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
            End If

            Return xmlIntegraResponse


        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
    End Function

    ''' <summary>This function is used for Finws Response and map it to Integra Response according to FinWS Interface_Name AccountHoldModify<PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResAccountHoldModify(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        ' Identical to the hold mapper except for the root name, INT_Response_AccountHoldModify,
        ' which CreateRootElementForIntegraResponse gives for this mode.
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Dim integraRootNodeName As String = CreateRootElementForIntegraResponse(xmlIntegraResponse, iInterface_Mode)
            Dim integraRootElement = xmlIntegraResponse.CreateElement(integraRootNodeName)
            xmlIntegraResponse.AppendChild(integraRootElement)
            Dim Header = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Header", "")
            Call AddXMLNode(xmlIntegraResponse, Header, "ExtendedData", "No")
            Dim Data = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Data", "")
            Dim ErrorDesc As String = ""
            Dim nodeList = xmlDocFinWSResponse.GetElementsByTagName("ActionCode")
            If nodeList.Count > 0 Then
                ErrorDesc = GetErrorDescByRespCode(nodeList.Item(0).InnerXml)
            End If
            Dim FINWS_Status = GetStatusFinWSResponse(iInterface_Mode, xmlDocFinWSResponse)
            If FINWS_Status = "S" Then
                Dim TXNID As String = xmlDocFinWSResponse.GetElementsByTagName("STAN").Item(0).InnerText


                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "S")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
                Call AddXMLNode(xmlIntegraResponse, Data, "RefNo", System.Guid.NewGuid.ToString())

            Else
                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "F")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
            End If

            Return xmlIntegraResponse


        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
    End Function

    ''' <summary>This function is used for Finws Response and map it to Integra Response according to FinWS Interface_Name AccountUnHold<PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResAccountUnHold(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        ' Identical to the hold mapper, with root INT_Response_SetAccountUnHold; the RefNo
        ' returned here is again a fresh GUID unrelated to the RefNo of the release request.
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Dim integraRootNodeName As String = CreateRootElementForIntegraResponse(xmlIntegraResponse, iInterface_Mode)
            Dim integraRootElement = xmlIntegraResponse.CreateElement(integraRootNodeName)
            xmlIntegraResponse.AppendChild(integraRootElement)
            Dim Header = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Header", "")
            Call AddXMLNode(xmlIntegraResponse, Header, "ExtendedData", "No")
            Dim Data = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Data", "")
            Dim ErrorDesc As String = ""
            Dim nodeList = xmlDocFinWSResponse.GetElementsByTagName("ActionCode")
            If nodeList.Count > 0 Then
                ErrorDesc = GetErrorDescByRespCode(nodeList.Item(0).InnerXml)
            End If
            Dim FINWS_Status = GetStatusFinWSResponse(iInterface_Mode, xmlDocFinWSResponse)
            If FINWS_Status = "S" Then
                Dim TXNID As String = xmlDocFinWSResponse.GetElementsByTagName("STAN").Item(0).InnerText


                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "S")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
                Call AddXMLNode(xmlIntegraResponse, Data, "RefNo", System.Guid.NewGuid.ToString())

            Else
                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "F")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
            End If

            Return xmlIntegraResponse


        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
    End Function

    ''' <summary>This function is used for Finws Response and map it to Integra Response according to FinWS Interface_Name AccountBalanceTransfer<PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResAccountBalanceTransfer(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        ' Maps the reply the same way as the hold mapper, with root
        ' INT_Response_SetBalanceTransfer. Here the success-branch ErrorDesc is trimmed, and the
        ' document is returned after the Try block instead of inside it.
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Dim integraRootNodeName As String = CreateRootElementForIntegraResponse(xmlIntegraResponse, iInterface_Mode)
            Dim integraRootElement = xmlIntegraResponse.CreateElement(integraRootNodeName)
            xmlIntegraResponse.AppendChild(integraRootElement)
            Dim Header = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Header", "")
            Call AddXMLNode(xmlIntegraResponse, Header, "ExtendedData", "No")
            Dim Data = Me.AddXMLNode(xmlIntegraResponse, integraRootElement, "Data", "")
            Dim ErrorDesc As String = ""
            Dim nodeList = xmlDocFinWSResponse.GetElementsByTagName("ActionCode")
            If nodeList.Count > 0 Then
                ErrorDesc = GetErrorDescByRespCode(nodeList.Item(0).InnerXml)
            End If
            Dim FINWS_Status = GetStatusFinWSResponse(iInterface_Mode, xmlDocFinWSResponse)
            If FINWS_Status = "S" Then
                Dim TXNID As String = xmlDocFinWSResponse.GetElementsByTagName("STAN").Item(0).InnerText


                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "S")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc.Trim())

                Call AddXMLNode(xmlIntegraResponse, Data, "RefNo", System.Guid.NewGuid.ToString())

            Else
                Call AddXMLNode(xmlIntegraResponse, Data, "Status", "F")
                Call AddXMLNode(xmlIntegraResponse, Data, "ErrorDesc", ErrorDesc)
            End If

        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try
        Return xmlIntegraResponse
    End Function

    ''' <summary>
    ''' Delegates to FinWSRespToIntegraResForReturnRefNoAPIs, which returns a new document with no
    ''' root element.
    ''' </summary>
    Private Function FinWSRespToIntegraResAutoAuthorizationEntries(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Return FinWSRespToIntegraResForReturnRefNoAPIs(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)
    End Function

    ''' <summary>This function is used for Finws Response and map it to Integra Response according to FinWS Interface_Name LoanCreationInFinWS<PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResLoanCreationInFinWS(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        ' Returns the document from FinWSRespToIntegraResForReturnTransactionIdAsExtLoanNoAPIs, a
        ' new XmlDocument with no content.
        Return FinWSRespToIntegraResForReturnTransactionIdAsExtLoanNoAPIs(xmlDocFinWSResponse, xmlComeFromIntegra, iInterface_Mode)
    End Function

    ''' <summary>This function is used for Finws Response and map Transaction_Id to Integra ExtCustID according to FinWS Interface_Name <PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResForReturnTransactionIdAsExtLoanNoAPIs(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Return xmlIntegraResponse

        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try

    End Function
    ''' <summary>This function is used for Finws Response and map STAN to Integra RefNo according to FinWS Interface_Name <PARAM name="xmlDocFinWSResponse"></PARAM><PARAM name="xmlComeFromIntegra"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function FinWSRespToIntegraResForReturnRefNoAPIs(ByVal xmlDocFinWSResponse As System.Xml.XmlDocument, ByVal xmlComeFromIntegra As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As System.Xml.XmlDocument
        Dim xmlIntegraResponse As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Try

            Return xmlIntegraResponse

        Catch ex As Exception
            Dim ErrorRespCode As String = clsStaticParameter.ErrorRespCodeXMLTransformation
            Return GenerateErrorXml(iInterface_Mode, ErrorRespCode)
        End Try

    End Function

    ''' <summary>This function is used for Generating Error Response in Integra Format from various condition that we fail both side  create error response in Integra Format<PARAM name="iInterface_Mode"></PARAM><PARAM name="ErrorRespCode"></PARAM><PARAM name="strCustomErrorMsg"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GenerateErrorXml(ByVal iInterface_Mode As Integer, ByVal ErrorRespCode As String, Optional ByVal strCustomErrorMsg As String = "") As System.Xml.XmlDocument
        ' Error documents use the same root name as a successful reply for the mode, an empty
        ' Header without ExtendedData, and a Data element holding Status F and ErrorDesc. An
        ' unknown mode gives the bare root name INT_Response_.
        Dim xmlResp As System.Xml.XmlDocument = New System.Xml.XmlDocument()

        Dim integraRootNodeName As String = CreateRootElementForIntegraResponse(xmlResp, iInterface_Mode)
        Dim integraRootElement As XmlElement = xmlResp.CreateElement(integraRootNodeName)
        xmlResp.AppendChild(integraRootElement)
        Dim Header = Me.AddXMLNode(xmlResp, integraRootElement, "Header", "")
        Dim Data = Me.AddXMLNode(xmlResp, integraRootElement, "Data", "")
        Dim ErrorDesc As String = ""
        ' A custom message of three or more characters is used as it is. A shorter one, including
        ' the empty default, falls back to the database text for ErrorRespCode, and only a code
        ' equal to COMMUNICATIONFAILED in any letter case gets that text prefixed with FinWS and a
        ' space.
        If strCustomErrorMsg.Length > 2 Then
            ErrorDesc = strCustomErrorMsg
        Else
            ErrorDesc = GetErrorDescByRespCode(ErrorRespCode)
            If ErrorRespCode.ToUpper = "COMMUNICATIONFAILED" Then
                ErrorDesc = "FinWS " & ErrorDesc
            End If

        End If
        Call AddXMLNode(xmlResp, Data, "Status", "F")
        Call AddXMLNode(xmlResp, Data, "ErrorDesc", ErrorDesc)
        Return xmlResp
    End Function

    ''' <summary>This function is used for Getting Interface Name from Interface_mode<PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GetInterfaceNameByInterface_Mode(ByVal iInterface_Mode As Integer) As String
        ' Gives the names CreateRootElementForIntegraResponse uses, without the INT_Response_
        ' prefix. AccountHoldModify has no case here and so yields an empty string.
        Dim strInterfaceName As String = ""

        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance

                strInterfaceName = "GetAccountBalance"
            Case Interface_Name.AccountHold

                strInterfaceName = "SetAccountHold"

            Case Interface_Name.AccountUnHold

                strInterfaceName = "SetAccountUnHold"
            Case Interface_Name.AccountBalanceTransfer

                strInterfaceName = "SetBalanceTransfer"

        End Select
        Return strInterfaceName
    End Function

    Private Function GetServiceIdByInterface_Mode(ByVal iInterface_Mode As Integer) As String
        ' Hold and release share the same service id; the hold-change mode and any unlisted mode
        ' yield an empty string.
        Dim ServiceId As String = ""
        Select Case iInterface_Mode
            Case Interface_Name.AccountBalance

                ServiceId = "ENQR"
            Case Interface_Name.AccountHold

                ServiceId = "NFIN"
            Case Interface_Name.AccountUnHold

                ServiceId = "NFIN"
            Case Interface_Name.AccountBalanceTransfer

                ServiceId = "FINP"

        End Select
        Return ServiceId
    End Function

    Private Function GetModuleIdByServiceId(ByVal strServiceId As String) As String
        ' Maps each service id from GetServiceIdByInterface_Mode to one module id. The comparison
        ' is case-sensitive, and an unknown or empty id gives an empty module id.
        Dim strModuleId As String = ""

        If strServiceId = "ENQR" Then
            strModuleId = "CUIN"
        ElseIf strServiceId = "NFIN" Then
            strModuleId = "CUFU"
        ElseIf strServiceId = "FINP" Then
            strModuleId = "XFR"
        End If

        Return strModuleId
    End Function

    Private Function GetTransactionCodeByInterfaceMode(ByVal iInterface_Mode As Integer) As String
        ' Only the transfer mode has a transaction code; every other mode gets an empty string.
        Dim TransactionCode As String = ""
        Select Case iInterface_Mode

            Case Interface_Name.AccountBalanceTransfer
                TransactionCode = "203"

        End Select

        Return TransactionCode
    End Function

    ''' <summary>This function is used for Create the full Path of Tag of xml using parameter of Integra Request and return value which is present in Integra Request<PARAM name="xmlDocfromIntegra"></PARAM><PARAM name="strNodePath"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GetSingleNodeTextbyNodePath(ByVal xmlDocfromIntegra As System.Xml.XmlDocument, ByVal strNodePath As String) As String
        ' Puts the name of the document's root element in front of a path such as /Data/AccountNo,
        ' giving Root/Data/AccountNo, which is evaluated relative to the document node, so an XML
        ' declaration or a comment before the root does not matter. The result is InnerXml, so
        ' markup characters come back in escaped form.
        strNodePath = xmlDocfromIntegra.DocumentElement.LocalName & strNodePath
        Dim selectNode = xmlDocfromIntegra.SelectSingleNode(strNodePath)
        Return selectNode.InnerXml
    End Function


    ''' <summary>This function is used for Create one more sibling of xml<PARAM name="xmlDoc"></PARAM><PARAM name="parentNode"></PARAM><PARAM name="strNode"></PARAM><PARAM name="strNodeText"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function AddXMLNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As System.Xml.XmlElement
        ' Appends a new element with one text child, even for an empty string. Serialization
        ' escapes markup in the text, so callers pass plain values. The new element is returned so
        ' it can act as a parent, as the Header and Data nodes do.
        Dim node As XmlElement = xmlDoc.CreateElement(strNode)
        Dim value As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.AppendChild(node)
        node.AppendChild(value)
        Return node
    End Function

    ''' <summary>This function is used for Create one child of xml<PARAM name="xmlDoc"></PARAM><PARAM name="parentNode"></PARAM><PARAM name="strNode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function AddXMLNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String) As System.Xml.XmlElement
        ' Appends an element with no children and returns it so later calls can nest under it.
        Dim node As XmlElement = xmlDoc.CreateElement(strNode)
        parentNode.AppendChild(node)
        Return node
    End Function

    ''' <summary>This function is used for Create one child of xml with Attribute name<PARAM name="xmlDoc"></PARAM><PARAM name="parentNode"></PARAM><PARAM name="strNode"></PARAM><PARAM name="strAttributeName"></PARAM><PARAM name="strAttributeValue"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strAttributeName As String, ByVal strAttributeValue As String) As System.Xml.XmlElement
        ' Sets the attribute on the new element before attaching it; the element gets no text.
        Dim node As XmlElement = xmlDoc.CreateElement(strNode)
        node.SetAttribute(strAttributeName, strAttributeValue)

        parentNode.AppendChild(node)
        Return node
    End Function

    ''' <summary>This function is used for Create one child of xml with Attribute name and value<PARAM name="xmlDoc"></PARAM><PARAM name="parentNode"></PARAM><PARAM name="strNode"></PARAM><PARAM name="strNodeText"></PARAM><PARAM name="strAttributeName"></PARAM><PARAM name="strAttributeValue"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function AddXMLNodeWithAttribute(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String, ByVal strAttributeName As String, ByVal strAttributeValue As String) As System.Xml.XmlElement
        ' Combines the attribute and text overloads: the attribute is set first, then the element
        ' is attached and its text child added.
        Dim node As XmlElement = xmlDoc.CreateElement(strNode)
        Dim value As XmlText = xmlDoc.CreateTextNode(strNodeText)
        node.SetAttribute(strAttributeName, strAttributeValue)

        parentNode.AppendChild(node)
        node.AppendChild(value)
        Return node
    End Function

    ''' <summary>This function is used for Create sibling of xml<PARAM name="xmlDoc"></PARAM><PARAM name="parentNode"></PARAM><PARAM name="strNode"></PARAM><PARAM name="strNodeText"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function AddXMLSiblingsNode(ByVal xmlDoc As System.Xml.XmlDocument, ByVal parentNode As XmlElement, ByVal strNode As String, ByVal strNodeText As String) As System.Xml.XmlElement
        Dim node As XmlElement = xmlDoc.CreateElement(strNode)
        Dim value As XmlText = xmlDoc.CreateTextNode(strNodeText)
        parentNode.InsertAfter(node, parentNode)
        Return node
    End Function

    ''' <summary>This function is used for Adding xMLRootElement in Integra Reponse which depends on the interface<PARAM name="xmlDocFinWSRespToIntegraRes"></PARAM><PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function CreateRootElementForIntegraResponse(ByVal xmlDocFinWSRespToIntegraRes As System.Xml.XmlDocument, ByVal iInterface_Mode As Integer) As String
        ' Only the mode decides the name; the document argument is not touched, so callers create
        ' and append the root themselves. Example: AccountHold gives INT_Response_SetAccountHold,
        ' AccountHoldModify gives INT_Response_AccountHoldModify, and any unlisted mode gives
        ' INT_Response_.
        Dim strInterfaceName As String = ""

        Select Case iInterface_Mode

            Case Interface_Name.AccountBalance

                strInterfaceName = "GetAccountBalance"
            Case Interface_Name.AccountHold

                strInterfaceName = "SetAccountHold"

            Case Interface_Name.AccountUnHold

                strInterfaceName = "SetAccountUnHold"

            Case Interface_Name.AccountBalanceTransfer

                strInterfaceName = "SetBalanceTransfer"
            Case Interface_Name.AccountHoldModify

                strInterfaceName = "AccountHoldModify"
        End Select

        Dim CreateRootElement As String = "INT_Response_" + strInterfaceName
        Return CreateRootElement
    End Function

    ''' <summary>This function is used for get the errordesc from database according to errorcode and integrationtype<PARAM name="strRespCode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GetErrorDescByRespCode(ByVal strRespCode As String) As String
        Dim ErrorDesc = ""
        ' Single quotes in the code are doubled so it stays inside its quoted literal in the
        ' procedure call, and the lookup is limited by the @integrationtype argument. The method
        ' returns whatever ExecScalerQuiery gives back for that code.
        sql = "UspGetErrorDesc @RespCode = '" & Replace(strRespCode, "'", "''") & "', @integrationtype = 7 "
        objDal = New NewDal
        ErrorDesc = objDal.ExecScalerQuiery(sql)
        Return ErrorDesc
    End Function

    ''' <summary>This function is used for getting status from FinWS according to condition and map it to Integra<PARAM name="iInterface_Mode"></PARAM><PARAM name="xmlDocFinWSResponse"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GetStatusFinWSResponse(ByVal iInterface_Mode As Integer, ByVal xmlDocFinWSResponse As System.Xml.XmlDocument) As Char
        ' Success means the first ActionCode element's text is exactly 000 after trimming. A
        ' missing ActionCode or any other code, including 00, gives F.
        Dim strStatus As Char = "F"c
        Dim nodeList = xmlDocFinWSResponse.GetElementsByTagName("ActionCode")
        If nodeList.Count > 0 AndAlso nodeList.Item(0).InnerText.Trim() = "000" Then
            strStatus = "S"c
        End If
        Return strStatus
    End Function

    ''' <summary>This function is used for getting Error Desc from FinWS according to condition and map it to Integra<PARAM name="iInterface_Mode"></PARAM><PARAM name="xmlDocFinWSResponse"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GetErrorDescFinWSResponse(ByVal iInterface_Mode As Integer, ByVal xmlDocFinWSResponse As System.Xml.XmlDocument) As String
        ' An ofsFaultMessage takes precedence, and only its first occurrence is used. Otherwise
        ' all error elements are joined: texts A and B build ", A, B", and Substring(1) removes
        ' only the first comma, leaving " A, B" with its leading space. With neither element
        ' present the result is empty.
        Dim strErrorDesc As String = ""
        Dim ofsFaultMessageNode = xmlDocFinWSResponse.GetElementsByTagName("ofsFaultMessage")
        Dim errorNode = xmlDocFinWSResponse.GetElementsByTagName("error")

        If ofsFaultMessageNode.Count > 0 Then
            strErrorDesc = ofsFaultMessageNode.Item(0).InnerText
        ElseIf errorNode.Count > 0 Then

            For Each Item As XmlNode In errorNode
                strErrorDesc += ", " & Item.InnerText
            Next
            If strErrorDesc.Contains(",") Then
                strErrorDesc = strErrorDesc.Substring(1)
            End If

        End If

        Return strErrorDesc
    End Function

    Private Function CreateBankRequestForL3Creation() As Integer
        ' Runs the stored procedure and converts its single scalar to an Int32 id; a Nothing
        ' result converts to 0. A result that cannot be converted throws, and the catch logs it
        ' with the stack trace before rethrowing.
        Dim iReturnBankRequestId As Integer = 0
        Try
            objDal = New NewDal
            sql = "UspCreateBankRequestL3Creation"
            iReturnBankRequestId = Convert.ToInt32(objDal.ExecScalerQuiery(sql))
        Catch ex As Exception
            Call clsWriteErrorLog.WriteLogFilethrd("Error - Bank XML by System for L3Createion : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, , , )
            Throw ex
        End Try
        Return iReturnBankRequestId
    End Function
    Private Function GenerateFinWSRequestId(ByVal iRequest_Id As Integer) As String
        ' Example: request id 4521 gives FinWS0010000004521, with the fixed 001 between the prefix
        ' and the ten-digit zero-padded id.
        Dim ReserveId As String = "001"
        Dim strRequestID As String = "FinWS" & ReserveId & iRequest_Id.ToString.PadLeft(10, "0"c)

        Return strRequestID
    End Function
    Private Function ArrayListForenquiryColumn(ByVal xnList As XmlNodeList) As ArrayList
        ' Collects each node's label attribute in node order, so list position i matches node i. A
        ' node without a label attribute makes .Value throw on Nothing.
        Dim myAL As New ArrayList()

        For Each Item As XmlNode In xnList
            myAL.Add(Item.Attributes("label").Value)
        Next

        Return myAL
    End Function

    Private Function FindMyObjectIndex(ByVal myList As ArrayList, ByVal strIdValue As String) As Int32


        ' ArrayList.IndexOf compares with Equals, so a string match is exact and case-sensitive.
        ' For duplicate labels the first match wins, and a miss returns -1.
        Dim objIndex As Int32 = myList.IndexOf(strIdValue)
        If objIndex < 0 Then
            Return -1
        Else
            Return objIndex
        End If

    End Function

    Private Function FindMyAttributeValue(ByVal myArList As ArrayList, ByVal xnListFrom As XmlNodeList, ByVal strIdValue As String) As String
        Try
            ' Treats myArList as labels that line up with xnListFrom: the position of strIdValue
            ' among the labels selects the node at the same position, and that node's InnerXml is
            ' returned. The lookup needs at least one label and at least as many nodes as labels.
            ' Otherwise, or when the label is absent, the prepared exception is thrown, logged in
            ' the catch and rethrown to the caller.
            Dim ex1 As New Exception("Error - Invalid XML Response form FinWS.  Attribute : " & strIdValue & " is not found in response XML ")

            Dim intIndexNo As Int32
            ' And evaluates both counts every time; the node count is compared with the label
            ' count because the label index is used directly as a node index.
            If myArList.Count > 0 And xnListFrom.Count >= myArList.Count Then
                intIndexNo = myArList.IndexOf(strIdValue)
                If intIndexNo < 0 Then
                    FindMyAttributeValue = Nothing
                    Throw ex1
                Else
                    FindMyAttributeValue = xnListFrom.Item(intIndexNo).InnerXml
                End If
            Else
                FindMyAttributeValue = Nothing
                Throw ex1
            End If
            Return FindMyAttributeValue
        Catch ex As Exception
            Call clsWriteErrorLog.WriteLogFilethrd("Error - FindMyAttributeValue : ", ex.StackTrace, Err.Number, ex.Message & " Source : " & ex.Source, , , )
            Throw ex
        End Try
    End Function

    ''' <summary>This function is used Calling the DefaultParameter From Database on Calling Stored Procedure according to parameter of FinWS<PARAM name="iInterface_Mode"></PARAM><EXCEPTION cref="Exception(Exception ex)"></EXCEPTION></summary>
    Private Function GetDefaultParametersXML(ByVal iInterface_Mode As Integer) As XmlDocument
        ' Fetches one XML string for the interface id and integration type and parses it. Text
        ' that is not well-formed XML makes LoadXml throw, and RequesXmlTransformation then logs
        ' the error and rethrows.
        Dim strXML As String = ""
        sql = "UspGetInterfaceParametersXML @InterfaceID = " & iInterface_Mode & ", @Integration_Type = 7"
        objDal = New NewDal
        strXML = objDal.ExecScalerQuiery(sql)
        Dim XMLDoc As New XmlDocument
        XMLDoc.LoadXml(strXML)
        Return XMLDoc
    End Function

    Private Function GetPreviousHoldAmount(ByVal RefNo As String) As Decimal
        ' The reference is embedded in a quoted literal with its single quotes doubled, and the
        ' returned scalar must convert with CDec. The hold-change and release builders send
        ' amounts derived from this value, so whatever is stored for the reference decides what
        ' they send.
        Dim PreviousHoldAmount As Decimal = 0D
        sql = "uspGetPreviousAmountHold @RefNo = '" & Replace(RefNo, "'", "''") & "'"
        objDal = New NewDal
        PreviousHoldAmount = CDec(objDal.ExecScalerQuiery(sql))
        Return PreviousHoldAmount
    End Function

End Class
