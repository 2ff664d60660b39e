// Stand-in (stubs/): the GazOps gazetteer web service and its login service, SOAP 1.1 over HTTP on a
// loopback port (document/literal wrapped, every reply a string), with the methods 007's GazopsService
// and ZALLETIALogin clients call, answered through the local gazetteer driver stand-in's engine.
// Subscriptions and click credits are a purchase check: every gazetteer answers unpaid until a test's
// own call to SetSubscription on this object.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;
using ZALLETIA.GazOps.Framework.GazopsCore;

namespace GazOpsStubs
{
    public class GazopsServiceStub : IDisposable
    {
        public const string GazopsNamespace = "http://www.zalletia.com/gazops", LoginNamespace = "http://www.zalletia.com/gazopslogin";
        /// <summary>The gazetteers the service lists: every operation, and streets, places and postcodes only.</summary>
        public const string AddressGazetteer = "ZX-ADDRESS", StreetGazetteer = "ZX-STREETS";
        /// <summary>The login stand-in's users and their passwords.</summary>
        public static readonly Dictionary<string, string> Users = new Dictionary<string, string> { { "surveyor", "ordnance" }, { "planner", "kelsford" } };
        static readonly string[] StreetOperations = { "postcode", "street", "placename", "postcodegeocode", "fetchrecord" };

        HttpListener mListener;
        readonly LocalGazetteerEngine mEngine = new LocalGazetteerEngine(null);
        readonly MemoryCacheEngine mCache = new MemoryCacheEngine();
        readonly Dictionary<string, DateTime> mTokens = new Dictionary<string, DateTime>();
        readonly Dictionary<string, int> mClicks = new Dictionary<string, int>();
        /// <summary>Minutes a login token lives.</summary>
        public int TokenMinutes = 20;
        /// <summary>An open service: LoginServiceURL answers "" and tokens are not checked.</summary>
        public bool OpenAccess;

        public int Port { get; private set; }
        public string Url { get { return "http://127.0.0.1:" + Port + "/gazops/GazopsService.asmx"; } }
        public string LoginUrl { get { return "http://127.0.0.1:" + Port + "/gazopslogin/ZALLETIALogin.asmx"; } }

        /// <summary>Starts the service and login stand-ins on 127.0.0.1:port; port 0 picks a free one.</summary>
        public static GazopsServiceStub Start(int port = 0)
        {
            GazopsServiceStub service = new GazopsServiceStub();
            for (int attempt = 1; ; attempt++)
            {
                service.Port = port != 0 ? port : FreePort();
                service.mListener = new HttpListener();
                service.mListener.Prefixes.Add("http://127.0.0.1:" + service.Port + "/");
                try { service.mListener.Start(); break; }
                catch (Exception) { if (port != 0 || attempt == 5) throw; }
            }
            new Thread(service.Serve) { IsBackground = true, Name = "GazOps service stand-in" }.Start();
            return service;
        }

        static int FreePort()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>Pays for the gazetteer: clicks below 0 is unlimited, else each search spends one.</summary>
        public void SetSubscription(string gazId, int clicks = -1)
        {
            lock (mClicks) mClicks[gazId] = clicks;
        }

        /// <summary>Ends every token issued so far; the next call with one is answered "Invalid Security Token".</summary>
        public void ExpireTokens()
        {
            lock (mTokens) mTokens.Clear();
        }

        public void Stop()
        {
            mListener.Close();
        }

        public void Dispose()
        {
            Stop();
        }

        void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try { context = mListener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(c => Answer((HttpListenerContext)c), context);
            }
        }

        void Answer(HttpListenerContext context)
        {
            string body;
            int status = 200;
            try
            {
                XmlDocument request = new XmlDocument();
                request.Load(context.Request.InputStream);
                XmlElement call = (XmlElement)request.SelectSingleNode("/*[local-name()='Envelope']/*[local-name()='Body']/*");
                Dictionary<string, string> args = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (XmlElement a in call.ChildNodes.OfType<XmlElement>()) args[a.LocalName] = a.InnerText;
                bool login = context.Request.Url.AbsolutePath.StartsWith("/gazopslogin/", StringComparison.OrdinalIgnoreCase);
                string m = call.LocalName;
                // Picks the method by the local name of the first element in the SOAP body and
                // never reads the SOAPAction header, unlike an ASP.NET .asmx service, which by
                // default routes a SOAP 1.1 request by that header. So a request whose header and
                // body name different methods is answered here by the body.
                string result = !login ? Call(m, args) : m == "Login" ? Login(Arg(args, "sUserName"), Arg(args, "sPassword")) : Call("", args);
                body = "<" + m + "Response xmlns=\"" + (login ? LoginNamespace : GazopsNamespace) + "\"><" + m + "Result>"
                    + SecurityElement.Escape(result) + "</" + m + "Result></" + m + "Response>";
            }
            catch (Exception ex)
            {
                status = 500;
                body = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" + SecurityElement.Escape(ex.Message) + "</faultstring></soap:Fault>";
            }
            byte[] bytes = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" "
                + "xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body>" + body + "</soap:Body></soap:Envelope>");
            try
            {
                context.Response.StatusCode = status;
                context.Response.ContentType = "text/xml; charset=utf-8";
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
            catch (Exception) { }
        }

        /// <summary>"&lt;minutes&gt;:&lt;token&gt;" for a user on the list with the right password, else "FAILED".</summary>
        public string Login(string user, string password)
        {
            string known;
            if (!Users.TryGetValue(user ?? "", out known) || known != password) return "FAILED";
            string token = TokenMinutes + ":" + Guid.NewGuid().ToString("N");
            lock (mTokens) mTokens[token] = DateTime.UtcNow.AddMinutes(TokenMinutes);
            return token;
        }

        string Call(string method, Dictionary<string, string> a)
        {
            switch (method)
            {
                case "ListGazetteers":
                    return "<GAZETTEER_LIST>" + Gazetteer(AddressGazetteer, "ZX Addresses", "Addresses, streets, places and postcodes of Ormbury and Kelsford")
                        + Gazetteer(StreetGazetteer, "ZX Streets", "Streets, places and postcodes of Ormbury and Kelsford") + "</GAZETTEER_LIST>";
                case "LoginServiceURL": return OpenAccess ? "" : LoginUrl;
                case "SubscriptionInformationURL": return "";   // no shop: only a test's SetSubscription pays
                case "DriverCapabilities": return Checked(a, null, () => Capabilities(Arg(a, "gazID")));
                case "GetServiceRestriction": return Checked(a, null, () => Restriction(Arg(a, "gazID")));
                case "PostcodeMatch": return Checked(a, "postcode", () => mEngine.PostcodeMatchAsXML(Arg(a, "sPostcode"), Envelope(a)));
                case "PostcodeGeocode": return Checked(a, "postcodegeocode", () => mEngine.PostcodeGeoCodeAsXML(Arg(a, "sPostcode"), Envelope(a)));
                case "StreetMatch":
                    return Checked(a, "street", () => mEngine.StreetMatchAsXML(Arg(a, "sStreetDescription"), XmlConvert.ToBoolean(Arg(a, "bFuzzy")),
                        Envelope(a), XmlConvert.ToInt32(Arg(a, "lMaxReturnRecords"))));
                case "PlaceNameMatch":
                    return Checked(a, "placename", () => mEngine.PlaceNameMatchAsXML(Arg(a, "sPlaceNameDescription"), XmlConvert.ToBoolean(Arg(a, "bFuzzy")),
                        XmlConvert.ToInt64(Arg(a, "lPlaceNameSizeMax")), XmlConvert.ToInt64(Arg(a, "lPlaceNameSizeMin")), Envelope(a), XmlConvert.ToInt32(Arg(a, "lMaxReturnRecords"))));
                case "DrillDownAddressQuery":
                    return Checked(a, "address", () => mEngine.DrillDownAddressQuery(Arg(a, "sAddressQueryString"), Arg(a, "picklistcriteria"), Arg(a, "singleAddressSelect"),
                        Arg(a, "queryReference"), XmlConvert.ToBoolean(Arg(a, "bFuzzy")), mCache, Envelope(a)));
                case "AddressGeocodeNI":
                    return Checked(a, "addressNIgeocode", () => mEngine.AddressGeocodeNIAsXML(Arg(a, "sAddress"), Envelope(a), XmlConvert.ToBoolean(Arg(a, "bFuzzyMatch"))));
                case "FetchRecord":
                    return Checked(a, "fetchrecord", () => mEngine.FetchRecordAsXML((eGazopsOperationTypes)XmlConvert.ToInt32(Arg(a, "recordtype")), Arg(a, "recordid"), Envelope(a)));
                case "FetchAddressAlias": return Checked(a, "addressalias", () => mEngine.FetchAddressAliasAsXML(Arg(a, "recordid"), Envelope(a)));
                default: throw new InvalidOperationException("Server did not recognize the value of HTTP Header SOAPAction: " + method + ".");
            }
        }

        static string Gazetteer(string id, string name, string description)
        {
            return "<GAZETTEER><GAZ_ID>" + id + "</GAZ_ID><GAZ_NAME>" + name + "</GAZ_NAME><GAZ_DESCRIPTION>" + description + "</GAZ_DESCRIPTION></GAZETTEER>";
        }

        static string Arg(Dictionary<string, string> a, string name)
        {
            string value;
            return a.TryGetValue(name, out value) ? value : "";
        }

        static GazopsEnvelope Envelope(Dictionary<string, string> a)
        {
            string envelope = Arg(a, "envelope");
            return envelope == "" ? null : new GazopsEnvelope(envelope);
        }

        /// <summary>Token, then gazetteer, then (for a search) operation, subscription and clicks, then the answer.</summary>
        string Checked(Dictionary<string, string> a, string operation, Func<XmlDocument> run)
        {
            if (!OpenAccess && !TokenValid(Arg(a, "securityToken"))) return LocalGazetteerEngine.Reply("Invalid Security Token").OuterXml;
            string gazId = Arg(a, "gazID");
            if (gazId != AddressGazetteer && gazId != StreetGazetteer)
            {
                XmlDocument unknown = LocalGazetteerEngine.Reply("Custom Message");
                LocalGazetteerEngine.Add(unknown.DocumentElement, "CUSTOM_MESSAGE", "Unknown gazetteer: " + gazId);
                return unknown.OuterXml;
            }
            if (operation != null)
            {
                if (!Supports(gazId, operation)) return LocalGazetteerEngine.Reply("Unsupported Operation").OuterXml;
                lock (mClicks)
                {
                    int clicks;
                    if (!mClicks.TryGetValue(gazId, out clicks)) return LocalGazetteerEngine.Reply("Not Subscribed").OuterXml;
                    if (clicks == 0) return LocalGazetteerEngine.Reply("Insufficient Clicks").OuterXml;
                    if (clicks > 0) mClicks[gazId] = clicks - 1;
                }
            }
            return run().OuterXml;
        }

        bool TokenValid(string token)
        {
            DateTime expires;
            lock (mTokens) return mTokens.TryGetValue(token, out expires) && expires > DateTime.UtcNow;
        }

        static bool Supports(string gazId, string operation)
        {
            return gazId == AddressGazetteer || StreetOperations.Contains(operation);
        }

        XmlDocument Capabilities(string gazId)
        {
            XmlDocument d = mEngine.DriverCapabilities();
            foreach (XmlElement op in d.SelectNodes("//OPERATION"))
            {
                if (!Supports(gazId, op.GetAttribute("type"))) op.InnerText = "false";
            }
            return d;
        }

        /// <summary>SERVICE_RESTRICTION/STATUS Unsubscribed, Restricted (RESTRICTION: the clicks left) or Unrestricted.</summary>
        XmlDocument Restriction(string gazId)
        {
            int clicks;
            bool paid;
            lock (mClicks) paid = mClicks.TryGetValue(gazId, out clicks);
            XmlDocument d = LocalGazetteerEngine.Reply("success");
            XmlElement r = LocalGazetteerEngine.Add(d.DocumentElement, "SERVICE_RESTRICTION");
            LocalGazetteerEngine.Add(r, "STATUS", !paid ? "Unsubscribed" : clicks < 0 ? "Unrestricted" : "Restricted");
            if (paid && clicks >= 0) LocalGazetteerEngine.Add(r, "RESTRICTION", clicks + " clicks remaining");
            return d;
        }
    }
}
