' Client proxy for a SOAP service with one operation, ProcessTransaction, which sends an account
' identifier string and returns a string. Every call goes through SoapHttpClientProtocol. The
' synchronous method blocks until the reply arrives. BeginProcessTransaction and
' EndProcessTransaction split the same call, and the IAsyncResult from Begin must be passed to End
' to get the result.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace securesoapnodechain
    
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="indexSoap", [Namespace]:="http://demos.solnobex.net/SecureSOAPNodeChain/index"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class index
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' This is only the default endpoint; callers can reassign Url before invoking.
            Me.Url = "http://localhost/dotnetproj/securesoapnodechain/sr1/sr1route.ashx"
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://demos.solnobex.net/SecureSOAPNodeChain/index/ProcessTransaction", RequestNamespace:="http://demos.solnobex.net/SecureSOAPNodeChain/index", ResponseNamespace:="http://demos.solnobex.net/SecureSOAPNodeChain/index", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcessTransaction(ByVal sAccID As String) As String
            ' Invoke finds this method's SOAP attribute by name and wraps sAccID in the request
            ' element. It returns the response parts in order, so the single string result is at
            ' index 0.
            Dim results() As Object = Me.Invoke("ProcessTransaction", New Object() {sAccID})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginProcessTransaction(ByVal sAccID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcessTransaction", New Object() {sAccID}, callback, asyncState)
        End Function
        
        Public Function EndProcessTransaction(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks until the reply arrives and rethrows any SOAP fault from it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
