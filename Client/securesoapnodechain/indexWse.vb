' WSE-enabled proxy for the same ProcessTransaction operation. It inherits
' WebServicesClientProtocol, so security tokens, signatures and encryption placed in
' RequestSoapContext are applied to the outgoing message. The synchronous and Begin/End
' asynchronous forms mirror the plain proxy, and MAIN uses this class to send its secured request.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace securesoapnodechain
    
    <System.Web.Services.WebServiceBindingAttribute(Name:="indexSoap", [Namespace]:="http://demos.solnobex.net/SecureSOAPNodeChain/index"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class indexWse
        Inherits Microsoft.Web.Services2.WebServicesClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Unlike the plain proxy's address, this one has no dotnetproj segment; secured
            ' requests go here unless Url is reassigned.
            Me.Url = "http://localhost/securesoapnodechain/sr1/sr1route.ashx"
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://demos.solnobex.net/SecureSOAPNodeChain/index/ProcessTransaction", RequestNamespace:="http://demos.solnobex.net/SecureSOAPNodeChain/index", ResponseNamespace:="http://demos.solnobex.net/SecureSOAPNodeChain/index", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcessTransaction(ByVal sAccID As String) As String
            ' RequestSoapContext must be set up before this call. The WSE output pipeline applies
            ' it to this request, including the must-understand security headers and body
            ' encryption.
            Dim results() As Object = Me.Invoke("ProcessTransaction", New Object() {sAccID})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginProcessTransaction(ByVal sAccID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcessTransaction", New Object() {sAccID}, callback, asyncState)
        End Function
        
        Public Function EndProcessTransaction(ByVal asyncResult As System.IAsyncResult) As String
            ' The result comes back as an object array, and CType converts its first part to the
            ' string reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
