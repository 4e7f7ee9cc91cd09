// Stand-in for Microsoft Web Services Enhancements 3.0, namespace Microsoft.Web.Services3.Addressing:
// the WS-Addressing headers of a received SOAP message.
using System.Xml;
using Microsoft.Web.Services.Wire;

namespace Microsoft.Web.Services3.Addressing
{
    /// <summary>
    /// The WS-Addressing headers of a message; a header that the message lacks is null.
    /// </summary>
    public class AddressingHeaders
    {
        private XmlDocument mEnvelope;

        internal AddressingHeaders(XmlDocument envelope)
        {
            mEnvelope = envelope;
        }

        private XmlElement Get(string name)
        {
            return SoapWire.Child(SoapWire.Header(mEnvelope, false), SoapWire.Wsa, name);
        }

        public To To { get { return AttributedUri.From<To>(Get("To")); } }
        public Action Action { get { return AttributedUri.From<Action>(Get("Action")); } }
        public MessageID MessageID { get { return AttributedUri.From<MessageID>(Get("MessageID")); } }
        public RelatesTo RelatesTo { get { return AttributedUri.From<RelatesTo>(Get("RelatesTo")); } }
        public EndpointReference From { get { return EndpointReference.From(Get("From")); } }
        public EndpointReference ReplyTo { get { return EndpointReference.From(Get("ReplyTo")); } }
        public EndpointReference FaultTo { get { return EndpointReference.From(Get("FaultTo")); } }
    }


    /// <summary>
    /// An addressing header that holds a URI.
    /// </summary>
    public class AttributedUri
    {
        private XmlElement mTargetElement;

        internal static T From<T>(XmlElement element) where T : AttributedUri, new()
        {
            if (element == null)
            {
                return null;
            }
            T header = new T();
            header.mTargetElement = element;
            return header;
        }

        /// <summary>
        /// The header's element in the message.
        /// </summary>
        public XmlElement TargetElement
        {
            get
            {
                return mTargetElement;
            }
        }
    }


    /// <summary>
    /// An addressing header that holds an endpoint reference.
    /// </summary>
    public class EndpointReference
    {
        private XmlElement mTargetElement;

        internal static EndpointReference From(XmlElement element)
        {
            if (element == null)
            {
                return null;
            }
            EndpointReference header = new EndpointReference();
            header.mTargetElement = element;
            return header;
        }

        public XmlElement TargetElement
        {
            get
            {
                return mTargetElement;
            }
        }
    }


    /// <summary>
    /// The wsa:To header.
    /// </summary>
    public class To : AttributedUri
    {
    }


    /// <summary>
    /// The wsa:Action header.
    /// </summary>
    public class Action : AttributedUri
    {
    }


    /// <summary>
    /// The wsa:MessageID header.
    /// </summary>
    public class MessageID : AttributedUri
    {
    }


    /// <summary>
    /// The wsa:RelatesTo header.
    /// </summary>
    public class RelatesTo : AttributedUri
    {
    }
}
