' Stand-ins for the ten core-banking connector libraries, whose servers can't be had here. They
' hold only the classes and members that clsRequestProcess.vb uses. Each transformation builds
' its answer from what it is given and prints one line naming the connector, the request id and
' that answer.

Friend Module ConnectorStandIn
    Function Reply(ByVal strConnector As String, ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer, ByVal strUserName As String, ByVal ParamArray strParams() As String) As XmlDocument
        Dim xmlAnswer As New XmlDocument
        xmlAnswer.LoadXml((<Response Connector=<%= strConnector %> RequestId=<%= iRequestId %> InterfaceMode=<%= iInterfaceMode %> UserName=<%= strUserName %>>
                               <%= From strParam In strParams Select <Param><%= strParam %></Param> %>
                               <%= XElement.Parse(xmlRequest.DocumentElement.OuterXml) %>
                           </Response>).ToString(SaveOptions.DisableFormatting))
        Console.WriteLine(strConnector & ": request " & iRequestId & " answered " & xmlAnswer.OuterXml)
        Return xmlAnswer
    End Function
End Module

Namespace NBOIntegrationLib
    Public Class clsXMLtransformation
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer) As XmlDocument
            Return Reply("NBOIntegrationLib", xmlRequest, iInterfaceMode, iRequestId, Nothing)
        End Function
    End Class
End Namespace

Namespace T24Integration
    Public Class clsStaticParameterT24
        Public Shared userNameT24 As String
        Public Shared passwordT24 As String
    End Class

    Public Class clsT24XMLtransformation
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer, ByVal strCoreBankingSecureParam As String, ByVal strPrimaryIdentifierParam As String) As XmlDocument
            Return Reply("T24Integration", xmlRequest, iInterfaceMode, iRequestId, clsStaticParameterT24.userNameT24, strCoreBankingSecureParam, strPrimaryIdentifierParam)
        End Function
    End Class
End Namespace

Namespace FGBSNGT24Integration
    Public Class clsStaticParameterT24FGBSNG
        Public Shared userNameT24 As String
        Public Shared passwordT24 As String
    End Class
End Namespace

Namespace FundwareIntegration
    Public Class clsStaticParameterFW
        Public Shared userNameFW As String
        Public Shared passwordFW As String
    End Class

    Public Class clsFundwareIntegration
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer) As XmlDocument
            Return Reply("FundwareIntegration", xmlRequest, iInterfaceMode, iRequestId, clsStaticParameterFW.userNameFW)
        End Function
    End Class
End Namespace

Namespace FinacleIntegration
    Public Class clsFinacleXMLtransformation
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer, ByVal strPrimaryIdentifierParam As String) As XmlDocument
            Return Reply("FinacleIntegration", xmlRequest, iInterfaceMode, iRequestId, Nothing, strPrimaryIdentifierParam)
        End Function
    End Class
End Namespace

Namespace FinnacleWSIntegration
    Public Class clsFinnacleWSXMLtransformation
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer) As XmlDocument
            Return Reply("FinnacleWSIntegration", xmlRequest, iInterfaceMode, iRequestId, Nothing)
        End Function
    End Class
End Namespace

Namespace NBOAMCIntegration
    Public Class clsXMLtransformation
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer) As XmlDocument
            Return Reply("NBOAMCIntegration", xmlRequest, iInterfaceMode, iRequestId, Nothing)
        End Function
    End Class
End Namespace

Namespace MilesPOCIntegration
    Public Class clsXMLtransformationMilesPOC
        Public Function RequesXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer, ByVal strCoreBankingSecureParam As String, ByVal strPrimaryIdentifierParam As String) As XmlDocument
            Return Reply("MilesPOCIntegration", xmlRequest, iInterfaceMode, iRequestId, Nothing, strCoreBankingSecureParam, strPrimaryIdentifierParam)
        End Function
    End Class
End Namespace

Namespace CVLIntegration
    Public Class clsCVLStaticParameters
        Public Shared userName As String
        Public Shared password As String
    End Class
End Namespace

Namespace SBIIntegration
    Public Class clsXMLtransformation
        Public Function RequestXmlTransformation(ByVal xmlRequest As XmlDocument, ByVal iInterfaceMode As Integer, ByVal iRequestId As Integer) As XmlDocument
            Return Reply("SBIIntegration", xmlRequest, iInterfaceMode, iRequestId, Nothing)
        End Function
    End Class
End Namespace
