/*
 * Sends sync tasks to a remote SOAP service through a client proxy whose endpoint address is fixed
 * when the proxy is built. The ProcessSyncTask operation sends a task's title, type and data as
 * three string parameters and turns the first value of the reply into a string. It can be called
 * blocking, or as a begin/end pair where the IAsyncResult from the begin call must be passed to
 * the end call to collect the reply.
 */
using System;
using System.Diagnostics;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using Microsoft.VisualBasic;
using System.Web;
using Microsoft.Web.Services2;
using Microsoft.Web.Services2.Messaging;

namespace Kentico.CMS.Staging
{
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Web.Services.WebServiceBindingAttribute(Name="SyncClientProxySoap", Namespace="http://localhost/SyncWebService/SyncServer")]
	public class SyncClientProxy : Microsoft.Web.Services2.WebServicesClientProtocol
	{
		public SyncClientProxy(string serverUrl) : base()
		{
            // Every call made through this proxy is sent to this address.
            this.Url = serverUrl;
		}

        [SoapDocumentMethod("http://localhost/SyncWebService/SyncServer/ProcessSyncTask", RequestNamespace="http://localhost/SyncWebService/SyncServer", ResponseNamespace="http://localhost/SyncWebService/SyncServer", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public string ProcessSyncTask(string taskTitle, string taskType, string taskData)
		{
            // The parameter order must match the service's wrapped document-literal message:
            // title, type, then data.
            object[] results = this.Invoke("ProcessSyncTask", new object[] { taskTitle,
                                                                             taskType,
                                                                             taskData});
            // Convert.ToString returns an empty string when the reply value is null.
            return System.Convert.ToString(results[0]);
		}

		public System.IAsyncResult BeginProcessSyncTask(string taskTitle, string taskType, string taskData, System.AsyncCallback callback, object asyncState)
		{
            return this.BeginInvoke("ProcessSyncTask", new object[] {
																	 taskTitle,
                                                                     taskType,
                                                                     taskData}, callback, asyncState);
		}

		public string EndProcessSyncTask(System.IAsyncResult asyncResult)
		{
            // This blocks until the reply for this asyncResult arrives, if it has not already.
            object[] results = this.EndInvoke(asyncResult);
            return System.Convert.ToString(results[0]);
		}
	}
}
