' Acts as the SOAP client for the remote ProcessSyncTask operation. It derives from the WSE
' WebServicesClientProtocol, so its RequestSoapContext can carry the tokens and signatures that
' SyncClient adds before calling. The synchronous call and the Begin/End pair all send the same
' three strings and return the first response element as a String.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Microsoft.Web.Services2

Namespace Kentico.CMS.SyncWebService
    
    <System.Web.Services.WebServiceBindingAttribute(Name:="SyncClientProxySoap", [Namespace]:="http://localhost/SyncWebService/SyncServer"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SyncClientProxy
        Inherits Microsoft.Web.Services2.WebServicesClientProtocol
        
        ''' <summary>
        ''' The endpoint comes from the caller, so one proxy class serves any target server.
        ''' </summary>
        Public Sub New(ByVal serverUrl As String)
            MyBase.New
            Me.Url = serverUrl
        End Sub
        
        ''' <summary>
        ''' The attribute sets the SOAPAction and namespaces that the remote service must match. The
        ''' reply is wrapped, and its first element is the status text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SyncWebService/SyncServer/ProcessSyncTask", RequestNamespace:="http://localhost/SyncWebService/SyncServer", ResponseNamespace:="http://localhost/SyncWebService/SyncServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcessSyncTask(ByVal taskTitle As String, ByVal taskType As String, ByVal taskData As String) As String
            Dim results() As Object = Me.Invoke("ProcessSyncTask", New Object() {taskTitle, taskType, taskData})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginProcessSyncTask(ByVal taskTitle As String, ByVal taskType As String, ByVal taskData As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcessSyncTask", New Object() {taskTitle, taskType, taskData}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Pass the IAsyncResult from BeginProcessSyncTask. A SOAP fault shows up here rather than
        ''' at Begin.
        ''' </summary>
        Public Function EndProcessSyncTask(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
