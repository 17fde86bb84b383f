/*
 * Base for XML-RPC style calls: a subclass passes a method name and adds string parameters, and
 * RequestToXml turns them into a methodCall document, optionally adding the client's session id as
 * an ssid parameter. Each instance gets a request id when constructed, and the raw reply is kept
 * in ResponseXml, whose being non-null is what responseLoaded reports.
 */
using System.Text;
using System.Collections.Generic;
using System;
using System.Xml.Serialization;

namespace Mitavan.Lib.Credentials
{
    public abstract class MCWebServiceRequest
    {
        public string methodName;
        private List<MCRpcValue> args = new List<MCRpcValue>();
        private string _requestId;
        private string _response;

        public string requestId()
        {
            return this._requestId;
        }

        public bool responseLoaded()
        {
            return this._response != null;
        }

        public string ResponseXml { get { return this._response; } set { this._response = value; } }

        public MCWebServiceRequest(string methodName)
        {
            this.methodName = methodName;
            // The id is fixed once here; for method "getProfile" it is "getProfile_" followed by
            // the 32 hex digits of a new GUID without hyphens.
            this.createRequestId();
        }

        private void createRequestId()
        {
            StringBuilder requestIdBuilder = new StringBuilder();
            requestIdBuilder.Append(this.methodName).Append("_");
            requestIdBuilder.Append(Guid.NewGuid().ToString("N"));
            this._requestId = requestIdBuilder.ToString();
        }

        /// <summary>
        /// Always reports success and does no other work in this class.
        /// </summary>
        public bool afterResponseLoaded()
        {
            return true;
        }

        public void addParam(string name, string val)
        {
            MCRpcValue mv = new MCRpcValue();
            mv.Name = name;
            mv.Value = val;
            args.Add(mv);
        }

        public string RequestToXml(MCClient client, bool addSessionIdParamFromClient = true)
        {
            // The ssid member is appended to args, so it comes after any parameters added earlier.
            if (client != null & addSessionIdParamFromClient)
            {
                this.addParam("ssid", client.SessionId());
            }

                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.XmlResolver = null;
            doc.PreserveWhitespace = true;
            System.Xml.XmlDeclaration xmldecl = doc.CreateXmlDeclaration("1.0", "utf-8", null);
            doc.AppendChild(xmldecl);

            System.Xml.XmlElement methodCall = doc.CreateElement("methodCall");
            doc.AppendChild(methodCall);

            System.Xml.XmlElement methodNameElement = doc.CreateElement("methodName");
            methodNameElement.InnerText = methodName;
            methodCall.AppendChild(methodNameElement);

            System.Xml.XmlElement paramsElement = doc.CreateElement("params");
            methodCall.AppendChild(paramsElement);

            // All parameters share this one param, whose value is a struct with one member per
            // argument, each holding a name and a string value; InnerText escapes characters such
            // as < and &.
            System.Xml.XmlElement paramElement = doc.CreateElement("param");
            paramsElement.AppendChild(paramElement);

            System.Xml.XmlElement valueElement = doc.CreateElement("value");
            paramElement.AppendChild(valueElement);

            if (args.Count > 0)
            {
                System.Xml.XmlElement structElement = doc.CreateElement("struct");
                valueElement.AppendChild(structElement);
                foreach (MCRpcValue mcval in args)
                {
                    System.Xml.XmlElement memberElement = doc.CreateElement("member");
                    structElement.AppendChild(memberElement);

                    System.Xml.XmlElement name = doc.CreateElement("name");
                    name.InnerText = mcval.Name;
                    memberElement.AppendChild(name);

                    System.Xml.XmlElement value = doc.CreateElement("value");
                    memberElement.AppendChild(value);

                    System.Xml.XmlElement str = doc.CreateElement("string");
                    str.InnerText = mcval.Value;
                    value.AppendChild(str);
                }
            }
            else
            {
                // With no arguments the single value carries a typeInvalid element instead of an
                // empty struct.
                valueElement.InnerXml = "<typeInvalid>invalid</typeInvalid>";
            }

            return doc.OuterXml;
        }

    }


    /// <summary>
    /// Name/value pair collected by addParam; the value is always sent as a string.
    /// </summary>
    public class MCRpcValue
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
