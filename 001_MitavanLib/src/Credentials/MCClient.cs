using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Net;
using System.Xml;
using System.Xml.Serialization;

namespace Mitavan.Lib.Credentials
{
    /// <summary>
    /// XML-RPC transport to the My Mitavan service; holds the session id of the signed-in user.
    /// The service address is the appSettings key "MyMitavanServer".
    /// </summary>
    public class MCClient
    {
        private readonly MCSessionInfo session;
        public string Error;

        public MCClient(MCSessionInfo session)
        {
            this.session = session;
        }

        public static string ServerUrl
        {
            get { return ConfigurationManager.AppSettings["MyMitavanServer"] ?? "https://login.portal.example/xmlrpc"; }
        }

        public string SessionId()
        {
            return session.sessionIdBuffer.ToString();
        }

        /// <summary>
        /// posts the request; returns null with Error set on a fault or a transport error
        /// </summary>
        public MethodResponse Call(MCWebServiceRequest request, bool addSessionId = true)
        {
            Error = null;
            try
            {
                using (WebClient wc = new WebClient())
                {
                    wc.Headers[HttpRequestHeader.ContentType] = "text/xml";
                    request.ResponseXml = wc.UploadString(ServerUrl, request.RequestToXml(this, addSessionId));
                }
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(request.ResponseXml);
                XmlNode fault = doc.SelectSingleNode("/methodResponse/fault/value/struct/member[name='faultString']/value");
                if (fault != null)
                {
                    Error = fault.InnerText;
                    return null;
                }
                using (StringReader r = new StringReader(request.ResponseXml))
                    return (MethodResponse)new XmlSerializer(typeof(MethodResponse)).Deserialize(r);
            }
            catch (Exception ex)
            {
                Error = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// the members of the response's struct as name/value pairs
        /// </summary>
        public static Dictionary<string, string> ToMap(MethodResponse response)
        {
            Dictionary<string, string> map = new Dictionary<string, string>();
            if (response?.Params == null || response.Params.Count == 0 || response.Params[0].Value?.Struct?.Members == null)
                return map;
            foreach (Member m in response.Params[0].Value.Struct.Members)
                map[m.Name] = m.Value?.StringValue ?? m.Value?.IntegerValue?.ToString() ?? m.Value?.Base64Value;
            return map;
        }
    }

    public class MCRequest : MCWebServiceRequest
    {
        public MCRequest(string methodName, params string[] nameValues) : base(methodName)
        {
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
                addParam(nameValues[i], nameValues[i + 1]);
        }
    }
}
