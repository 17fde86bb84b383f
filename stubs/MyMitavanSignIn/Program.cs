// Stand-in for the My-Mitavan sign-in service: an XML-RPC endpoint on this machine that answers every methodCall with a fault (a refusal), so the licence check stays in force.
using System;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;

namespace MyMitavanSignIn
{
    public static class SignInServer
    {
        public const string DefaultPrefix = "http://127.0.0.1:8731/";

        public static HttpListener Start(string prefix = DefaultPrefix)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            new Thread(() => Serve(listener)) { IsBackground = true }.Start();
            return listener;
        }

        static void Serve(HttpListener listener)
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { return; }
                using (HttpListenerResponse res = ctx.Response)
                {
                    string method;
                    try
                    {
                        var doc = new XmlDocument { XmlResolver = null };
                        using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                            doc.LoadXml(r.ReadToEnd());
                        method = doc.SelectSingleNode("/methodCall/methodName").InnerText;
                    }
                    catch (Exception)
                    {
                        res.StatusCode = 400;
                        continue;
                    }
                    Console.WriteLine("refused: " + method);
                    byte[] body = Encoding.UTF8.GetBytes(Fault(401, method + ": sign-in refused, the My-Mitavan service is not available here"));
                    res.ContentType = "text/xml";
                    res.OutputStream.Write(body, 0, body.Length);
                }
            }
        }

        static string Fault(int code, string message)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><methodResponse><fault><value><struct>" +
                   "<member><name>faultCode</name><value><int>" + code + "</int></value></member>" +
                   "<member><name>faultString</name><value><string>" + SecurityElement.Escape(message) + "</string></value></member>" +
                   "</struct></value></fault></methodResponse>";
        }

        static void Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : DefaultPrefix;
            Start(prefix);
            Console.WriteLine("My-Mitavan sign-in stand-in listening on " + prefix + " (refuses every call)");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
