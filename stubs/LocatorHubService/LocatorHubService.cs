// Stand-in for the LocatorHub server (stubs/), which can't be had: a SOAP 1.1 document/literal
// service on a loopback port that answers the calls of 003's proxy Hub.LocatorHub (ListLocators,
// Match, Geocode, Rectify, ReverseGeocode, FetchRecord, Capabilities and each *_Binary: 4-byte
// length plus gzip of the result's XML) by opening the locator the call names through 003's
// LocatorFactory from this program's own LocatorList (LocatorHubService.exe.config), and a plain
// sign-in stand-in, <dir>/Rest.svc/GetToken: a token (first 3 characters = lifetime in minutes)
// for a user of its appSettings, HTTP 401 otherwise; a call carrying a token it did not issue is
// refused. Start: mono LocatorHubService.exe <port>; the service is http://127.0.0.1:<port>/LocatorHub/LocatorHub.asmx
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Web.Services;
using System.Xml;
using System.Xml.Serialization;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace Stubs
{
    public class LocatorHubService : IDisposable
    {
        const string Hub = "http://www.zalletia.com/locatorhub";
        const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        readonly HttpListener _Listener = new HttpListener();
        readonly System.Configuration.Configuration _Config;
        readonly Dictionary<string, DateTime> _Tokens = new Dictionary<string, DateTime>();
        static readonly Dictionary<string, XmlSerializer[]> _Wire = new Dictionary<string, XmlSerializer[]>();

        public static void Main(string[] args)
        {
            LocatorHubService hub = new LocatorHubService(args.Length > 0 ? int.Parse(args[0]) : 0);
            Console.WriteLine("LocatorHub stand-in at " + hub.Url + " (Ctrl+C stops it)");
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Serves on 127.0.0.1:port (0: a free port) until disposed.</summary>
        public LocatorHubService(int port)
        {
            _Config = ConfigurationManager.OpenExeConfiguration(typeof(LocatorHubService).Assembly.Location);
            if (port == 0)
            {
                TcpListener free = new TcpListener(IPAddress.Loopback, 0);
                free.Start();
                port = ((IPEndPoint)free.LocalEndpoint).Port;
                free.Stop();
            }
            Url = "http://127.0.0.1:" + port + "/LocatorHub/LocatorHub.asmx";
            _Listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _Listener.Start();
            Thread serve = new Thread(Serve);
            serve.IsBackground = true;
            serve.Start();
        }

        public string Url { get; private set; }

        public void Dispose()
        {
            _Listener.Close();
        }

        void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try { context = _Listener.GetContext(); }
                catch (Exception) { return; }
                try { Answer(context.Request, context.Response); }
                catch (Exception e) { Console.Error.WriteLine(e); context.Response.StatusCode = 500; }
                context.Response.Close();
            }
        }

        void Answer(HttpListenerRequest request, HttpListenerResponse response)
        {
            if (request.Url.AbsolutePath.EndsWith("/Rest.svc/GetToken", StringComparison.OrdinalIgnoreCase))
            {
                KeyValueConfigurationElement user = _Config.AppSettings.Settings["User:" + request.QueryString["Username"]];
                if (user == null || user.Value != request.QueryString["Password"])
                {
                    response.StatusCode = 401;
                    return;
                }
                string token = "060" + Guid.NewGuid().ToString("N");
                _Tokens[token] = DateTime.UtcNow.AddMinutes(60);
                Write(response, "<string xmlns=\"http://schemas.microsoft.com/2003/10/Serialization/\">" + token + "</string>");
                return;
            }
            string given = request.QueryString["Token"];
            if (given != null && !(_Tokens.ContainsKey(given) && _Tokens[given] > DateTime.UtcNow))
            {
                response.StatusCode = 401;
                return;
            }
            XmlDocument envelope = new XmlDocument();
            envelope.Load(request.InputStream);
            XmlNode call = envelope.GetElementsByTagName("Body", Soap)[0].SelectSingleNode("*");
            MethodInfo method = GetType().GetMethod(call.LocalName);
            if (method == null || !method.IsDefined(typeof(WebMethodAttribute), false))
                throw new InvalidOperationException("No method " + call.LocalName);
            StringWriter text = new StringWriter();
            using (XmlTextWriter reply = new XmlTextWriter(text))
            {
                reply.WriteStartElement("soap", "Envelope", Soap);
                reply.WriteStartElement("soap", "Body", Soap);
                try
                {
                    XmlSerializer[] wire = Wire(method);
                    object result = method.Invoke(this, (object[])wire[0].Deserialize(new XmlNodeReader(call)));
                    wire[1].Serialize(reply, new object[] { result });
                }
                catch (TargetInvocationException e)
                {
                    response.StatusCode = 500;
                    reply.WriteStartElement("soap", "Fault", Soap);
                    reply.WriteElementString("faultcode", "soap:Server");
                    reply.WriteElementString("faultstring", e.InnerException.Message);
                    reply.WriteEndElement();
                }
                reply.WriteEndElement();
                reply.WriteEndElement();
            }
            Write(response, text.ToString());
        }

        static void Write(HttpListenerResponse response, string xml)
        {
            byte[] body = Encoding.UTF8.GetBytes(xml);
            response.ContentType = "text/xml; charset=utf-8";
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
        }

        /// <summary>The method's request and response as the proxy's document/literal wrapped call writes and reads them.</summary>
        static XmlSerializer[] Wire(MethodInfo method)
        {
            if (!_Wire.ContainsKey(method.Name))
            {
                List<XmlReflectionMember> parameters = new List<XmlReflectionMember>();
                foreach (ParameterInfo p in method.GetParameters())
                    parameters.Add(new XmlReflectionMember { MemberName = p.Name, MemberType = p.ParameterType });
                XmlReflectionMember result = new XmlReflectionMember { MemberName = method.Name + "Result", MemberType = method.ReturnType };
                XmlReflectionImporter importer = new XmlReflectionImporter();
                _Wire[method.Name] = XmlSerializer.FromMappings(new XmlMapping[] {
                    importer.ImportMembersMapping(method.Name, Hub, parameters.ToArray(), true),
                    importer.ImportMembersMapping(method.Name + "Response", Hub, new XmlReflectionMember[] { result }, true) });
            }
            return _Wire[method.Name];
        }

        /// <summary>The result's XML, gzipped after its length in 4 bytes.</summary>
        static byte[] Binary(object result)
        {
            MemoryStream xml = new MemoryStream();
            new XmlSerializer(result.GetType()).Serialize(xml, result);
            MemoryStream binary = new MemoryStream();
            binary.Write(BitConverter.GetBytes((int)xml.Length), 0, 4);
            using (GZipStream zip = new GZipStream(binary, CompressionMode.Compress, true))
                xml.WriteTo(zip);
            return binary.ToArray();
        }

        LocatorListConfigurationSection LocatorList
        {
            get { return (LocatorListConfigurationSection)_Config.GetSection("LocatorList"); }
        }

        Locator Open(string locatorId)
        {
            LocatorConfig config = LocatorList.Locators[locatorId];
            if (config == null)
                throw new ArgumentException("No locator " + locatorId + " on this hub");
            if (config.TypeOfConnection == TypeOfLocatorConnection.DirectConnect)
                config.AssemblyFolder = Path.Combine(Path.GetDirectoryName(_Config.FilePath), config.AssemblyFolder);
            return LocatorFactory.OpenLocator(config, (CacheProviderConfigSection)_Config.GetSection("LocatorCacheProvider"), (CoordinateConversionConfigSection)_Config.GetSection("LocatorCoordinateConversionProvider"));
        }

        [WebMethod]
        public RemoteLocator[] ListLocators()
        {
            List<RemoteLocator> hosted = new List<RemoteLocator>();
            foreach (LocatorConfig config in LocatorList.Locators)
                hosted.Add(new RemoteLocator(config.Name, config.Description, config.LocatorId));
            return hosted.ToArray();
        }

        [WebMethod]
        public MatchResult Match(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID)
        {
            using (Locator locator = Open(inLocatorId))
                return locator.Match(inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID);
        }

        [WebMethod]
        public byte[] Match_Binary(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID)
        {
            return Binary(Match(inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID));
        }

        [WebMethod]
        public GeocodeResult Geocode(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            using (Locator locator = Open(inLocatorId))
                return locator.Geocode(inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
        }

        [WebMethod]
        public byte[] Geocode_Binary(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            return Binary(Geocode(inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem));
        }

        [WebMethod]
        public RectifyResult Rectify(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            using (Locator locator = Open(inLocatorId))
                return locator.Rectify(inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
        }

        [WebMethod]
        public byte[] Rectify_Binary(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            return Binary(Rectify(inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem));
        }

        [WebMethod]
        public ReverseGeocodeResult ReverseGeocode(string locatorId, string matchTerm, Point point, int inputCoordinateSystem, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem)
        {
            using (Locator locator = Open(locatorId))
                return locator.ReverseGeocode(matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem);
        }

        [WebMethod]
        public byte[] ReverseGeocode_Binary(string locatorId, string matchTerm, Point point, int inputCoordinateSystem, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem)
        {
            return Binary(ReverseGeocode(locatorId, matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem));
        }

        [WebMethod]
        public FetchRecordResult FetchRecord(string inLocatorId, string inMatchTerm, string inRecordId, RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem)
        {
            using (Locator locator = Open(inLocatorId))
                return locator.FetchRecord(inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem);
        }

        [WebMethod]
        public byte[] FetchRecord_Binary(string inLocatorId, string inMatchTerm, string inRecordId, RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem)
        {
            return Binary(FetchRecord(inLocatorId, inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem));
        }

        [WebMethod]
        public LocatorCapabilities Capabilities(string inLocatorId)
        {
            using (Locator locator = Open(inLocatorId))
                return locator.Capabilities();
        }
    }
}
