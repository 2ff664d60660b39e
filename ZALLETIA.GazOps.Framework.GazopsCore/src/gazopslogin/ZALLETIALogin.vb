' Wraps the login web service as a SOAP client. Login sends a user name and password and returns
' the single string the service replies with. SoapHttpClientProtocol serializes the argument array
' in the order given. BeginLogin and EndLogin split the same request into an asynchronous start
' and a blocking finish.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gazopslogin
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ZALLETIALoginSoap", [Namespace]:="http://www.zalletia.com/gazopslogin")>  _
    Public Class ZALLETIALogin
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Default endpoint on the local machine; assign Url before the first call to reach a
            ' different server.
            Me.Url = "http://localhost/ZALLETIALoginService/ZALLETIALogin.asmx"
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazopslogin/Login", RequestNamespace:="http://www.zalletia.com/gazopslogin", ResponseNamespace:="http://www.zalletia.com/gazopslogin", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal sUserName As String, ByVal sPassword As String) As String
            Dim results() As Object = Me.Invoke("Login", New Object() {sUserName, sPassword})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginLogin(ByVal sUserName As String, ByVal sPassword As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Login", New Object() {sUserName, sPassword}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits for the call begun by BeginLogin and raises any fault there; results(0)
        ''' holds the returned string.
        ''' </summary>
        Public Function EndLogin(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
