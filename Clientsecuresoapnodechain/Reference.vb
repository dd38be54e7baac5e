' Two client proxies for the same ProcessTransaction operation on the indexSoap binding: indexWse
' derives from the WSE 2.0 WebServicesClientProtocol so WS-* message handling can be applied to
' its calls, while index uses plain SoapHttpClientProtocol. Each sends the account identifier to
' the routing handler URL set in its constructor and returns the service's string reply. Calls are
' either synchronous through ProcessTransaction, or asynchronous through BeginProcessTransaction,
' whose IAsyncResult must later be passed to EndProcessTransaction to get the result.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols



<System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute,  _
 System.Web.Services.WebServiceBindingAttribute(Name:="indexSoap", [Namespace]:="http://demos.example/SecureSOAPNodeChain/index")>  _
Public Class indexWse
    Inherits Microsoft.Web.Services2.WebServicesClientProtocol
    
    Public Sub New()
        MyBase.New
        ' The default endpoint is the first route handler on localhost; set Url after
        ' construction to reach another node.
        Me.Url = "http://localhost/securesoapnodechain/sr1/sr1route.ashx"
    End Sub
    
    ''' <summary>
    ''' The SOAPAction and namespaces must match the service's description, and wrapped literal
    ''' style sends sAccID as a child element of a ProcessTransaction element.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://demos.example/SecureSOAPNodeChain/index/ProcessTransaction", RequestNamespace:="http://demos.example/SecureSOAPNodeChain/index", ResponseNamespace:="http://demos.example/SecureSOAPNodeChain/index", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ProcessTransaction(ByVal sAccID As String) As String
        ' Invoke finds this method's SOAP attributes by its name and returns the response
        ' parts as an array whose first element is the result string.
        Dim results() As Object = Me.Invoke("ProcessTransaction", New Object() {sAccID})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginProcessTransaction(ByVal sAccID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Returns without waiting; the callback receives an IAsyncResult that carries
        ' asyncState.
        Return Me.BeginInvoke("ProcessTransaction", New Object() {sAccID}, callback, asyncState)
    End Function
    
    Public Function EndProcessTransaction(ByVal asyncResult As System.IAsyncResult) As String
        ' EndInvoke blocks until the response arrives and rethrows any SOAP fault raised by
        ' the call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
End Class

<System.Web.Services.WebServiceBindingAttribute(Name:="indexSoap", [Namespace]:="http://demos.example/SecureSOAPNodeChain/index"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class index
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    Public Sub New()
        MyBase.New
        ' This default path has an extra dotnetproj segment compared with indexWse.
        Me.Url = "http://localhost/dotnetproj/securesoapnodechain/sr1/sr1route.ashx"
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://demos.example/SecureSOAPNodeChain/index/ProcessTransaction", RequestNamespace:="http://demos.example/SecureSOAPNodeChain/index", ResponseNamespace:="http://demos.example/SecureSOAPNodeChain/index", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ProcessTransaction(ByVal sAccID As String) As String
        Dim results() As Object = Me.Invoke("ProcessTransaction", New Object() {sAccID})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginProcessTransaction(ByVal sAccID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("ProcessTransaction", New Object() {sAccID}, callback, asyncState)
    End Function
    
    Public Function EndProcessTransaction(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
End Class
