/*
 * Wraps a Hub.LocatorHub object and configures how it authenticates before listing locators. The
 * constructors set its URL and, depending on the authentication mode, either Windows credentials
 * or token settings. In token mode, ListLocators gets a token through GetToken and appends it to
 * the base URL before each call. Tokens live in a static cache shared by every instance, keyed by
 * the full token request URL and guarded by one lock, so repeat calls within a token's lifetime
 * skip the network request.
 */
using System;
using System.Net;
using System.Xml;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.IO;
using System.Diagnostics;

namespace ZALLETIA.LocatorHub.Client {
    public class HubInformation {
        /// <summary>
        /// _BaseUrl is set only by the five-argument constructor, and the token fields only by that
        /// constructor in Token mode; ListLocators reads them to rebuild the URL.
        /// </summary>
        private Hub.LocatorHub _Hub;
        private string _BaseUrl = string.Empty;
        private bool _NeedsToken = false;
        private string _TokenUser = string.Empty;
        private string _TokenPass = string.Empty;
        private string _TokenUrl = string.Empty;
        static TraceSource Log = new TraceSource("ZALLETIA.Locator.Trace");
        private static Dictionary<string, TokenCache> _CachedTokens;
        private static readonly object _CacheLock = new object();
        public HubInformation(string inUrl) {
            this._Hub = new Hub.LocatorHub();
            this._Hub.Url = inUrl;
            
        }

        public HubInformation(string inUrl, Configuration.AuthenticationMode authenticationMode, string username, string password, string tokenUrl) {
            this._BaseUrl = inUrl;
            this._Hub = new Hub.LocatorHub();
            switch (authenticationMode)
            {
            case Configuration.AuthenticationMode.Token:
                this._NeedsToken = true;
                this._TokenUser = username;
                this._TokenPass = password;
                // A null or empty token URL is derived from the service URL instead.
                if(!string.IsNullOrEmpty(tokenUrl))
                {
                    this._TokenUrl = tokenUrl;
                }
                else
                {
                    this._TokenUrl = ConstructTokenUrlFromServiceUrl(inUrl);
                }
                this._Hub.Url = inUrl;
                break;
            case Configuration.AuthenticationMode.Windows:
                string[] components = username.Split(new string[] { "\\" }, StringSplitOptions.None);
                string domain = string.Empty;
                string actualUsername = string.Empty;
                if (components.Length == 1) {
                    actualUsername = components[0];
                }
                else {
                    domain = components[0];
                    actualUsername = components[1];
                }
                this._Hub.Credentials = new NetworkCredential(actualUsername, password, domain);
                this._Hub.Url = inUrl;
                break;
            case Configuration.AuthenticationMode.CurrentWindows:
                this._Hub.Credentials = CredentialCache.DefaultCredentials;
                this._Hub.Url = inUrl;
                break;
            default:
                this._Hub.Url = inUrl;
                break;
            }
        }

        public HubInformation(string inUrl, Configuration.AuthenticationMode authenticationMode, string username, string password)
            : this(inUrl, authenticationMode, username, password, "") {
        }

        /// <summary>
        /// Sets credentials only for CurrentWindows; every other mode, Token included, just sets
        /// the URL.
        /// </summary>
        public HubInformation(string inUrl, Configuration.AuthenticationMode authenticationMode) {
            this._Hub = new Hub.LocatorHub();
            this._Hub.Url = inUrl;
            if (authenticationMode == Configuration.AuthenticationMode.CurrentWindows) {
                this._Hub.Credentials = CredentialCache.DefaultCredentials;
            }
        }

        public RemoteLocator[] ListLocators() {
            if (_NeedsToken) {
                string token = GetToken(_TokenUrl, _TokenUser, _TokenPass);
                // Rebuilds the URL on every call so the token sent is the current cached or
                // renewed one; _BaseUrl keeps the URL without the query.
                _Hub.Url = string.Format("{0}?Token={1}", _BaseUrl, token);
            }
            return _Hub.ListLocators();
        }
        internal static string ConstructTokenUrlFromServiceUrl(string serviceUrl)
        {
            // Drops the last path segment and appends Rest.svc/GetToken, so ".../Hub/Locator.asmx"
            // becomes ".../Hub/Rest.svc/GetToken". When
            // LocatorFactory.AlwaysUseHttpsForGeneratedTokenUrl is set, a leading http: becomes
            // https:.
            int lastSlash = serviceUrl.LastIndexOf('/');
            string baseUrl = serviceUrl.Substring(0, lastSlash);
            string toReturn = string.Format("{0}/Rest.svc/GetToken", baseUrl);
            toReturn = toReturn.Trim();
            if (LocatorFactory.AlwaysUseHttpsForGeneratedTokenUrl && toReturn.StartsWith("http:", StringComparison.InvariantCultureIgnoreCase))
            {
                toReturn = "https:" + toReturn.Substring("http:".Length);
            }
            return toReturn;
        }

        ///<summary>Method to fetch token from the Hub.</summary>
        ///<param name="url">URL to LocatorHub Rest.svc/GetToken service.</param>
        ///<param name="username">Username to fetch token for.</param>
        ///<param name="password">Password associated with the username</param>
        internal static string GetToken(string url, string username, string password) {
            string returnValue = string.Empty;
            try {
                // The user name is trimmed and upper-cased before escaping, while the password is
                // only escaped. The whole URL, credentials included, is the cache key, so a
                // different password gets its own entry.
                string finalUrl = string.Format("{0}?Username={1}&Password={2}&format=pox", url, Uri.EscapeDataString(username.ToUpper().Trim()), Uri.EscapeDataString(password));
                lock (_CacheLock) {
                    if (CachedTokens != null && CachedTokens.ContainsKey(finalUrl)) {
                        if (CachedTokens[finalUrl].IsValid()) {
                            returnValue = CachedTokens[finalUrl].Token;
                        }
                        else {
                            CachedTokens.Remove(finalUrl);
                        }
                    }
                }
                if (string.IsNullOrEmpty(returnValue)) {
                    try {
                        // The callback is attached only for this request and removed in the
                        // finally block even if the request throws; while attached, it rejects any
                        // certificate with policy errors.
                        ServicePointManager.ServerCertificateValidationCallback += ValidateRemoteCertificate;
                        WebRequest request = WebRequest.Create(finalUrl);
                        WebResponse response = request.GetResponse();
                        using (Stream str = response.GetResponseStream()) {
                            using (XmlTextReader reader = new XmlTextReader(str)) {
                                // The token is the value of the second node read from the
                                // response.
                                reader.Read();
                                reader.Read();
                                returnValue = reader.Value;
                                int timeout = 0;
                                // The first three characters of the token are read as its lifetime
                                // in minutes, and the entry expires one minute early: "060..."
                                // gives 60, so the cache keeps it for 59 minutes. If they don't
                                // parse, timeout stays 0 and the entry is already expired when
                                // stored.
                                int.TryParse(returnValue.Substring(0, 3), out timeout);

                                TokenCache tokenCache = new TokenCache(returnValue, DateTime.Now.AddMinutes(timeout - 1).ToUniversalTime());
                                lock (_CacheLock) {
                                    CachedTokens[finalUrl] = tokenCache;
                                }
                            }
                        }
                    }
                    finally {
                        ServicePointManager.ServerCertificateValidationCallback -= ValidateRemoteCertificate;
                    }
                }
            }
            catch (WebException) {
                throw new Exception("Unable to connect to Token Service");
            }
            return returnValue;
        }

        private static bool ValidateRemoteCertificate(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors policyErrors) {
            return policyErrors == System.Net.Security.SslPolicyErrors.None;
        }

        /// <summary>
        /// One cached token with its expiry and creation time, both in UTC.
        /// </summary>
        private class TokenCache
        {
            public TokenCache(string token, DateTime timeout)
            {
                this.Timeout = timeout;
                this.Token = token;
                this.Creation = DateTime.Now.ToUniversalTime();
            } 

            public DateTime Timeout { get; set; }
            public string Token { get; set; }
            public DateTime Creation { get; set; }

            public bool IsValid()
            {
                // Valid while the current UTC time is before Timeout and not earlier than
                // Creation, so an entry is also rejected if the clock is set back before it was
                // made.
                if (this.Timeout > DateTime.Now.ToUniversalTime() && DateTime.Now.ToUniversalTime() >= this.Creation)
                    return true;
                else
                    return false;

            }

        }

        /// <summary>
        /// Creates the dictionary on first use; GetToken reads and writes it only inside
        /// _CacheLock.
        /// </summary>
        private static Dictionary<string, TokenCache> CachedTokens
        {
            get
            {
                if (HubInformation._CachedTokens == null)
                {
                    HubInformation._CachedTokens = new Dictionary<string, TokenCache>();
                }
                return HubInformation._CachedTokens;
            }
            set { HubInformation._CachedTokens = value; }
        }


    }
}
