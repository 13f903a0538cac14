' Codes the integration classes look up in the ErrorDescription table.
Public Class clsStaticParameter

    Public Const ErrorRespCodeCommunicationFailed As String = "COMMUNICATIONFAILED"
    Public Const ErrorRespCodeXMLTransformation As String = "XMLTRANSFORMATION"

End Class
