// Stands in for the vendor's licence server: the LanteRia SOAP service that the licensing
// library (LanteRia, class LanteRia.LanteRia) calls. It listens on 127.0.0.1 and refuses
// every call: Login hands out no token, RefreshToken answers false, and every other operation
// answers a WebServiceResponse with Success false and an error message. It never grants anything.
using System;
using System.IO;
using System.Net;
using System.Security;
using System.Threading;
using System.Xml;

namespace LicenceServer
{
    public sealed class LicenceServer : IDisposable
    {
        const string Ns = "http://licensing.vendor.example/LanteRia/";
        static readonly string[] Operations = { "Login", "IsAdmin", "IsSuperAdmin", "GetLicensingData", "GetLicensingDataForUser",
            "UpdateLicensingData", "UpdateLicensingData2", "CreateLicense", "CreateLicense2", "GetProductList", "RefreshToken" };

        readonly HttpListener listener = new HttpListener();
        public string Url { get; private set; }
        public Action<string> Log = Console.WriteLine;

        // Starts listening on http://127.0.0.1:port/ and serves calls on a background thread.
        public static LicenceServer Start(int port)
        {
            var s = new LicenceServer();
            s.Url = "http://127.0.0.1:" + port + "/LanteRia.asmx";
            s.listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            s.listener.Start();
            new Thread(s.Serve) { IsBackground = true }.Start();
            return s;
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); } catch (Exception) { return; }
                try { Answer(ctx); } catch (Exception ex) { Log("error: " + ex.Message); }
            }
        }

        void Answer(HttpListenerContext ctx)
        {
            string body = new StreamReader(ctx.Request.InputStream).ReadToEnd();
            string op = null, args = "";
            try
            {
                var doc = new XmlDocument();
                doc.LoadXml(body);
                var bodyEl = doc.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/");
                var call = bodyEl.Count > 0 ? bodyEl[0].FirstChild as XmlElement : null;
                if (call != null && call.NamespaceURI == Ns && Array.IndexOf(Operations, call.LocalName) >= 0)
                {
                    op = call.LocalName;
                    foreach (XmlNode a in call.ChildNodes)
                        if (a is XmlElement && a.LocalName != "LicensingData")
                            args += " " + a.LocalName + "=" + a.InnerText;
                }
            }
            catch (XmlException) { }

            string reply;
            if (op == null)
            {
                Log("unknown call refused: " + ctx.Request.Headers["SOAPAction"]);
                ctx.Response.StatusCode = 500;
                reply = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>Unknown operation</faultstring></soap:Fault>";
            }
            else
            {
                Log(op + args + " -> refused");
                string result;
                if (op == "Login") result = "";
                else if (op == "RefreshToken") result = "false";
                else result = SecurityElement.Escape(
                    "<?xml version=\"1.0\" encoding=\"utf-8\"?><WebServiceResponse><Success>false</Success><Data></Data>" +
                    "<ErrorMessage>Refused by the licence server stand-in: " + op + " is not granted.</ErrorMessage></WebServiceResponse>");
                reply = "<" + op + "Response xmlns=\"" + Ns + "\"><" + op + "Result>" + result + "</" + op + "Result></" + op + "Response>";
            }
            byte[] bytes = System.Text.Encoding.UTF8.GetBytes(
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                reply + "</soap:Body></soap:Envelope>");
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        public void Dispose() { listener.Close(); }

        // mono LicenceServer.exe PORT
        static int Main(string[] argv)
        {
            int port;
            if (argv.Length != 1 || !int.TryParse(argv[0], out port))
            {
                Console.Error.WriteLine("usage: mono LicenceServer.exe PORT");
                return 2;
            }
            using (var s = Start(port))
            {
                Console.WriteLine("Licence server stand-in refusing every call at " + s.Url);
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
