' Tests the sr2 router node: its output filter must sign the message body with the router
' certificate, and its route handler must pass on only requests signed by that certificate.
' Envelope builds the request XML and Certificate looks certificates up in the local machine
' store. Post sends a raw envelope over HTTP so that fault responses come back as text.
' WsuSignedXml lets SignedXml resolve the wsu:Id that refers to the body.
Imports System.Net
Imports System.Security.Cryptography.Xml
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Security
Imports Microsoft.Web.Services2.Security.Tokens
Imports Microsoft.Web.Services2.Security.X509

<TestFixture()> _
Public Class RouterTests
    Private Const Sr2Url As String = "http://localhost/securesoapnodechain/sr2/sr2route.ashx"
    Private Const Wsse As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"

    ' A request for ProcessTransaction("42") with the given Security headers.
    Private Shared Function Envelope(ByVal headers As String) As SoapEnvelope
        Dim env As New SoapEnvelope()
        ' The wsse prefix is declared on the root so that header fragments passed in can use wsse:
        ' and soap: without declaring them.
        env.LoadXml("<soap:Envelope xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/' xmlns:wsse='" & Wsse & "'><soap:Header>" & headers & "</soap:Header>" & _
            "<soap:Body><ProcessTransaction xmlns='http://demos.example/SecureSOAPNodeChain/index'><sAccID>42</sAccID></ProcessTransaction></soap:Body></soap:Envelope>")
        Return env
    End Function

    Private Shared Function Certificate(ByVal keyIdentifier As String) As X509Certificate
        Dim store As X509CertificateStore = X509CertificateStore.LocalMachineStore("My")
        store.OpenRead()
        ' The key identifier is decoded from base64 and the first match is returned; with no
        ' match, indexing the empty result throws.
        Return store.FindCertificateByKeyIdentifier(Convert.FromBase64String(keyIdentifier))(0)
    End Function

    Private Shared Function Post(ByVal env As SoapEnvelope) As String
        Dim request As WebRequest = WebRequest.Create(Sr2Url)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        request.Headers("SOAPAction") = """http://demos.example/SecureSOAPNodeChain/index/ProcessTransaction"""
        Using stream As Stream = request.GetRequestStream()
            env.Save(stream)
        End Using
        Dim response As WebResponse
        Try
            ' A SOAP fault comes back with an HTTP error status, which makes GetResponse throw;
            ' the exception's response carries the fault body, so it is read the same way. With no
            ' response at all, e.Response is Nothing and reading it fails.
            response = request.GetResponse()
        Catch e As WebException
            response = e.Response
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ' Finds the signed body by its wsu:Id.
    Private Class WsuSignedXml
        Inherits SignedXml

        Public Sub New(ByVal document As XmlDocument)
            MyBase.New(document)
        End Sub

        Public Overrides Function GetIdElement(ByVal document As XmlDocument, ByVal idValue As String) As XmlElement
            ' The default SignedXml lookup matches only unprefixed Id attributes; matching on the
            ' local name also finds the namespaced wsu:Id placed on the body.
            Return document.SelectSingleNode("//*[@*[local-name()='Id']='" & idValue & "']")
        End Function
    End Class

    <Test()> _
    Public Sub OutputFilterSignsTheBodyWithTheRouterCertificate()
        Dim env As SoapEnvelope = Envelope("<wsse:Security/>")
        Call New sr2.SWMOutputFilter().ProcessMessage(env)

        Dim header As XmlElement = env.Header("Security", Wsse)
        Dim router As X509Certificate = Certificate("gBfo0147lM6cKnTbbMSuMVvmFY4=")
        Assert.That(header("BinarySecurityToken", Wsse).InnerText, [Is].EqualTo(Convert.ToBase64String(router.RawData)))
        Dim signed As New WsuSignedXml(env)
        signed.LoadXml(header("Signature", SignedXml.XmlDsigNamespaceUrl))
        Assert.That(signed.CheckSignature(router.PublicKey.Key), [Is].True)
        ' The reference URI has the form #id, so Substring(1) drops the '#' before lookup, and the
        ' element it resolves to must be the Body itself.
        Assert.That(signed.GetIdElement(env, signed.SignedInfo.References(0).Uri.Substring(1)), [Is].SameAs(env.Body))
    End Sub

    <Test()> _
    Public Sub OutputFilterRefusesAnActorOnTheFirstSecurityHeader()
        Dim env As SoapEnvelope = Envelope("<wsse:Security soap:actor='http://schemas.xmlsoap.org/soap/actor/next'/><wsse:Security/>")
        ' Assert.Throws requires exactly the Exception type, not a subclass of it.
        Dim e As Exception = Assert.Throws(Of Exception)(Sub() Call New sr2.SWMOutputFilter().ProcessMessage(env))
        Assert.That(e.Message, [Is].EqualTo("No Actorless Attribute for the Ultimate Receiver"))
    End Sub

    <Test()> _
    Public Sub Sr2ForwardsOnlyWhatTheTrustedRouterSigned()
        Dim signed As SoapEnvelope = Envelope("<wsse:Security/>")
        Call New sr2.SWMOutputFilter().ProcessMessage(signed)
        Assert.That(Post(signed), Does.Contain("Transaction Success"))

        ' The same request with an empty Security header is refused; Post returns the fault text
        ' rather than throwing.
        Dim unsigned As String = Post(Envelope("<wsse:Security/>"))
        Assert.That(unsigned, Does.Contain("soap:MustUnderstand").And.Contains("An invalid security token was provided"))

        ' Signed over the body, but by a certificate other than the trusted one.
        Dim proxy As New Client.securesoapnodechain.indexWse()
        proxy.Url = Sr2Url
        Dim other As New X509SecurityToken(Certificate("bBwPfItvKp3b6TNDq+14qs58VJQ="))
        proxy.RequestSoapContext.Security.Tokens.Add(other)
        proxy.RequestSoapContext.Security.Elements.Add(New MessageSignature(other))
        ' Assert.Catch accepts a SoapException or any subclass of it.
        Dim fault As SoapException = Assert.Catch(Of SoapException)(Sub() proxy.ProcessTransaction("42"))
        Assert.That(fault.Code, [Is].EqualTo(SoapException.MustUnderstandFaultCode))
        Assert.That(fault.Message, Does.Contain("An invalid security token was provided"))

        ' Carries the trusted certificate, but the body is signed by another.
        proxy = New Client.securesoapnodechain.indexWse()
        proxy.Url = Sr2Url
        ' The trusted token is present, but the signature is made with the other certificate's
        ' token, so carrying the trusted certificate alone must not be enough.
        proxy.RequestSoapContext.Security.Tokens.Add(New X509SecurityToken(Certificate("gBfo0147lM6cKnTbbMSuMVvmFY4=")))
        proxy.RequestSoapContext.Security.Tokens.Add(other)
        proxy.RequestSoapContext.Security.Elements.Add(New MessageSignature(other))
        fault = Assert.Catch(Of SoapException)(Sub() proxy.ProcessTransaction("42"))
        Assert.That(fault.Message, Does.Contain("An invalid security token was provided"))
    End Sub
End Class
