/*
 * Calls a remote SOAP sync service that takes a task's title, type and data as three strings and
 * returns a string reply. The constructor fixes the endpoint, and each call goes there through the
 * base protocol class. ProcessSyncTask blocks until the reply arrives. BeginProcessSyncTask and
 * EndProcessSyncTask make the same call asynchronously and must be used as a pair.
 */
namespace Kentico.CMS.Staging {
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    
    
    [System.Web.Services.WebServiceBindingAttribute(Name="SyncClientProxySoap", Namespace="http://localhost/SyncWebService/SyncServer")]
    [DesignerCategoryAttribute("code")]
    [DebuggerStepThroughAttribute()]
    public class SyncClientProxy : Microsoft.Web.Services3.WebServicesClientProtocol {
        public SyncClientProxy(string serverUrl) {
            // Every request from this instance goes to this endpoint.
            this.Url = serverUrl;
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://localhost/SyncWebService/SyncServer/ProcessSyncTask", RequestNamespace="http://localhost/SyncWebService/SyncServer", ResponseNamespace="http://localhost/SyncWebService/SyncServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string ProcessSyncTask(string taskTitle, string taskType, string taskData) {
            // The array order must match the method's parameter order, because the wrapped request
            // is built from it by position.
            object[] results = this.Invoke("ProcessSyncTask", new object[] {
                        taskTitle,
                        taskType,
                        taskData});
            return System.Convert.ToString(results[0]);
        }
        
        public System.IAsyncResult BeginProcessSyncTask(string taskTitle, string taskType, string taskData, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("ProcessSyncTask", new object[] {
                        taskTitle,
                        taskType,
                        taskData}, callback, asyncState);
        }
        
        public string EndProcessSyncTask(System.IAsyncResult asyncResult) {
            // Pass the IAsyncResult that BeginProcessSyncTask returned; results[0] holds the
            // reply.
            object[] results = this.EndInvoke(asyncResult);
            return System.Convert.ToString(results[0]);
        }
    }
}
