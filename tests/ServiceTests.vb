' Calls the service directly through the plain generated proxy, both synchronously and with
' Begin/End, and through the WSE proxy at its unchanged default address. ProcessTransactionAs adds
' a UsernameToken-signed header so that the tests can check which credentials the chain accepts.
' The last test reads the advertised endpoint from the service's WSDL.
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services2.Security
Imports Microsoft.Web.Services2.Security.Tokens

<TestFixture()> _
Public Class ServiceTests
    Private Const ServiceUrl As String = "http://localhost/securesoapnodechain/service/index.asmx"

    <Test()> _
    Public Sub ProxiesReturnTheServiceAnswer()
        Dim plain As New Client.securesoapnodechain.index()
        plain.Url = ServiceUrl
        Assert.That(plain.ProcessTransaction("42"), [Is].EqualTo("Transaction Success"))
        Assert.That(plain.EndProcessTransaction(plain.BeginProcessTransaction("", Nothing, Nothing)), [Is].EqualTo("Transaction Failure"))

        Dim secured As New Client.securesoapnodechain.indexWse()
        Assert.That(secured.EndProcessTransaction(secured.BeginProcessTransaction("42", Nothing, Nothing)), [Is].EqualTo("Transaction Success"))
    End Sub

    ' Sends through the whole chain a request signed by a UsernameToken for the next node.
    Private Shared Function ProcessTransactionAs(ByVal username As String, ByVal password As String) As String
        Dim proxy As New Client.securesoapnodechain.indexWse()
        Dim header As New Microsoft.Web.Services2.Security.Security()
        ' The extra header is addressed to the next SOAP node rather than the ultimate receiver.
        ' SendNone keeps the password out of the message while it still keys the signature, so the
        ' checking node needs the same password to verify it.
        header.Actor = "http://schemas.xmlsoap.org/soap/actor/next"
        Dim token As New UsernameToken(username, password, PasswordOption.SendNone)
        header.Tokens.Add(token)
        header.Elements.Add(New MessageSignature(token))
        proxy.RequestSoapContext.ExtendedSecurity.Add(header)
        Return proxy.ProcessTransaction("42")
    End Function

    <Test()> _
    Public Sub ServiceAcceptsOnlyTheAccountsOwnPassword()
        Assert.That(ProcessTransactionAs("demouser", "DEF"), [Is].EqualTo("Transaction Success"))
        ' A wrong password and another user name must both end in a fault.
        Assert.Catch(Of SoapException)(Sub() ProcessTransactionAs("demouser", "YOUR_PASSWORD"))
        Assert.Catch(Of SoapException)(Sub() ProcessTransactionAs("otheruser", "DEF"))
    End Sub

    <Test()> _
    Public Sub WsdlCarriesTheAddressThatMyWsdlAddressSets()
        Dim wsdl As New XmlDocument()
        wsdl.Load(ServiceUrl & "?wsdl")
        Dim address As XmlElement = wsdl.GetElementsByTagName("address", "http://schemas.xmlsoap.org/wsdl/soap/")(0)
        ' The WSDL points callers at the sr1 route handler, not at this service URL.
        Assert.That(address.GetAttribute("location"), [Is].EqualTo("http://localhost/dotnetproj/securesoapnodechain/sr1/sr1route.ashx"))
    End Sub
End Class
