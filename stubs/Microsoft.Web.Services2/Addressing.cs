// Stand-in for Microsoft Web Services Enhancements 2.0, namespace Microsoft.Web.Services2.Addressing:
// the WS-Addressing headers of a received SOAP message.
using System.Xml;
using Microsoft.Web.Services.Wire;

namespace Microsoft.Web.Services2.Addressing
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

        public AttributedUri To { get { return AttributedUri.From(Get("To")); } }
        public AttributedUri Action { get { return AttributedUri.From(Get("Action")); } }
        public AttributedUri MessageID { get { return AttributedUri.From(Get("MessageID")); } }
        public AttributedUri RelatesTo { get { return AttributedUri.From(Get("RelatesTo")); } }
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

        internal static AttributedUri From(XmlElement element)
        {
            if (element == null)
            {
                return null;
            }
            AttributedUri header = new AttributedUri();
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
}
