Imports Microsoft.Web.Services2
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services2.Security
Imports Microsoft.Web.Services2.Security.X509
Imports Microsoft.Web.Services2.Security.Tokens
Imports Microsoft.Web.Services2.Security.Utility

Partial Public Class MAIN

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread for dialogs and
    ''' COM-based controls.
    ''' </summary>
    <System.STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New MAIN)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim xserv As New Client.securesoapnodechain.indexWse

        ' SendNone keeps the password out of the message. The token is still the signing key,
        ' so the receiver must already know the password to check the signature.
        Dim userToken As New UsernameToken("demouser", "DEF", PasswordOption.SendNone)


        'Create Certificate Store object 
        Dim objCertificateStore As X509CertificateStore
        objCertificateStore = X509CertificateStore.CurrentUserStore("AddressBook")
        objCertificateStore.OpenRead()

        'Get ref. to the X.509 certificate located in the Current User store using the key identifier base64 string as a search crteria
        Dim objIntermediary2 As X509Certificate
        ' Indexing (0) throws if no certificate in the AddressBook store has this key
        ' identifier.
        objIntermediary2 = objCertificateStore.FindCertificateByKeyIdentifier(System.Convert.FromBase64String("bBwPfItvKp3b6TNDq+14qs58VJQ="))(0)
        objCertificateStore.Close()

        'Create an X.509 binary security token
        Dim x509SecurityTokenEncriptor As New X509SecurityToken(objIntermediary2)

        'Create a new empty Security object that will be targetted for the next node in the chain
        Dim nodeSecurityHeader As New Microsoft.Web.Services2.Security.Security

        ' Under the SOAP 1.1 "next" role, the first node that receives the message processes
        ' this signed header. The body encryption below is keyed to the intermediary2
        ' certificate instead.
        nodeSecurityHeader.Actor = "http://schemas.xmlsoap.org/soap/actor/next"

        'Add the security tokens and elements to the Security object
        nodeSecurityHeader.Tokens.Add(userToken)
        ' The signature is keyed by the username token added just above, so the token and the
        ' signature must stay in the same header.
        nodeSecurityHeader.Elements.Add(New MessageSignature(userToken))

        'Make sure the header block is must-understand
        nodeSecurityHeader.MustUnderstand = True

        'ADD the Security object to Extended Security collection in the SOAP context of index web service proxy object
        xserv.RequestSoapContext.ExtendedSecurity.Add(nodeSecurityHeader)

        'Make sure the Security header block is must-understand
        xserv.RequestSoapContext.Security.MustUnderstand = True

        'Encrypt the body message. 
        'Public key of intermediary2 used for encrypting the key 
        xserv.RequestSoapContext.Security.Elements.Add(New EncryptedData(x509SecurityTokenEncriptor))


        Dim strRes As String
        ' This call blocks the UI thread until the reply arrives. A fault from any node in the
        ' chain comes back here as a SoapException.
        strRes = xserv.ProcessTransaction(TextBox1.Text)

        MessageBox.Show(strRes)

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("IExplore.exe", "http://www.solnobex.example/blog")
    End Sub

End Class
