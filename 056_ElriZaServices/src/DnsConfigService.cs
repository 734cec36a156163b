/*
 * Resolves service URLs from a DNS configuration XML file. It picks the top-level element whose
 * ServerType matches the current LEAP server and reads named children from it. Every property
 * getter first calls RefreshUrls, which recomputes all cached values only when the server or
 * country code differs from the last refresh. The XML file is loaded once per instance. Country
 * code 5 selects the _NZ variants for the schema, content app management and calc URLs.
 */
using System.Linq;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class DnsConfigService : IDnsConfigService
    {
        /// <summary>
        /// Country code that switches three lookups to their keys ending in _NZ.
        /// </summary>
        private const int NzCountryCode = 5;

        readonly ILeapPathService _leapPathService;
        /// <summary>
        /// Loaded on the first refresh and kept for the lifetime of this instance.
        /// </summary>
        XElement _dnsConfigXML;

        /// <summary>
        /// Server and country captured at the last refresh. They start as null and 0, so the first
        /// property access refreshes unless the server is null and the country code is 0, in which
        /// case every value stays null.
        /// </summary>
        string _currentLeapServer;
        int _currentCountryCode;
        string _DocsApi;
        string _ByLawyersLandingPage;
        string _ContentAppManagementApi;
        string _ObvoLioIntegratorApi;
        string _PrecedentUsageApi;
        string _ContentGatewayApi;
        string _SchemaApi;
        string _RenraRiaApi;
        string _SuperDiaryApi;
        string _msTeamsIntegrationUrl;
        string _LEAPAuthUrl;
        string _LEAP365LoginUrl;
        string _CalcApiUrl;
        string _MatterAppsUrl;
        string _localisation;

        public DnsConfigService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;            
        }

        /// <summary>
        /// Returns the text of the named child of the first top-level element whose ServerType
        /// equals the current server. It returns null when no element matches or when the key is
        /// absent.
        /// </summary>
        string GetUrl(string key)
        {
            XElement leapServerNode = _dnsConfigXML.Elements()
                .Where(el => el.Elements("ServerType").FirstOrDefault()?.Value == _leapPathService.LeapServer).FirstOrDefault();

            if (leapServerNode == null)
            {
                return null;
            }

            return leapServerNode.Elements(key).FirstOrDefault()?.Value;
        }

        void RefreshUrls()
        {
            // Recomputes all values only when either input has changed, so repeated property reads
            // cost one comparison each.
            if (_currentLeapServer != _leapPathService.LeapServer
                || _currentCountryCode != _leapPathService.CountryCode)
            {
                // The file is read only once. A later change to DnsConfigXMLPath is not picked up
                // by this instance.
                if (_dnsConfigXML == null)
                {
                    _dnsConfigXML = XMLUtil.LoadXMLFile(_leapPathService.DnsConfigXMLPath);
                }

                // For example, country code 5 reads the "SytaRenURL_NZ" key, and any other code
                // reads "SytaRenURL".
                if (_leapPathService.CountryCode == NzCountryCode)
                {
                    _SchemaApi = GetUrl("SytaRenURL_NZ");
                }
                else
                {
                    _SchemaApi = GetUrl("SytaRenURL");
                }

                if(_leapPathService.CountryCode == NzCountryCode)
                {
                    _ContentAppManagementApi = GetUrl("ContentAppManagementApiURL_NZ");
                }
                else
                {
                    _ContentAppManagementApi = GetUrl("ContentAppManagementApiURL");
                }
                _DocsApi = GetUrl("DocsRESTAPIServiceURL");
                _ByLawyersLandingPage = GetUrl("ByLawyersLandingPage");
                _ObvoLioIntegratorApi = GetUrl("ObvoLioIntegratorURL");
                _PrecedentUsageApi = GetUrl("PrecedentUsageURL");
                _ContentGatewayApi = GetUrl("ContentGatewayApiURL");
                _RenraRiaApi = GetUrl("RenraRiaAPI");
                _SuperDiaryApi = GetUrl("SuperDiaryApiURL");
                _msTeamsIntegrationUrl = GetUrl("MSTeamsIntegrationURL");
                _LEAPAuthUrl = GetUrl("LEAPAuthURL");
                _LEAP365LoginUrl = GetUrl("LEAP365LoginURL");

                if (_leapPathService.CountryCode == NzCountryCode)
                {
                    _CalcApiUrl = GetUrl("ValbeLioURL_NZ");
                }
                else
                {
                    _CalcApiUrl = GetUrl("ValbeLioURL");
                }
                _MatterAppsUrl = GetUrl("MatterAppsURL");


                // The snapshot is stored after the earlier lookups, so an exception in any of them
                // leaves the old snapshot in place and the next property access tries the refresh
                // again.
                _currentLeapServer = _leapPathService.LeapServer;
                _currentCountryCode = _leapPathService.CountryCode;

                // Localisation uses the same lookup as the URLs, so its value is whatever text the
                // server element's Localisation child holds, or null.
                _localisation = GetUrl("Localisation");
            }
        }

        /// <summary>
        /// Each getter checks for a server or country change before returning its value. A key
        /// missing from the file yields null.
        /// </summary>
        public string ByLawyersLandingPage
        {
            get
            {
                RefreshUrls();
                return _ByLawyersLandingPage;
            }
        }
        public string DocsApi
        {
            get
            {
                RefreshUrls();
                return _DocsApi;
            }
        }

        public string ContentAppManagementApi
        {
            get
            {
                RefreshUrls();
                return _ContentAppManagementApi;
            }
        }

        public string ObvoLioIntegratorApi
        {
            get
            {
                RefreshUrls();
                return _ObvoLioIntegratorApi;
            }
        }

        public string PrecedentUsageApi
        {
            get
            {
                RefreshUrls();
                return _PrecedentUsageApi;
            }
        }

        public string ContentGatewayApi
        {
            get
            {
                RefreshUrls();
                return _ContentGatewayApi;
            }
        }

        public string SchemaApi
        {
            get
            {
                RefreshUrls();
                return _SchemaApi;
            }
        }

        public string RenraRiaApi
        {
            get
            {
                RefreshUrls();
                return _RenraRiaApi;
            }
        }

        public string SuperDiaryApi
        {
            get
            {
                RefreshUrls();
                return _SuperDiaryApi;
            }
        }

        public string MsTeamsIntegrationUrl
        {
            get
            {
                RefreshUrls();
                return _msTeamsIntegrationUrl;
            }
        }

        public string LEAPAuthUrl
        {
            get
            {
                RefreshUrls();
                return _LEAPAuthUrl;
            }
        }

        public string LEAP365LoginUrl
        {
            get
            {
                RefreshUrls();
                return _LEAP365LoginUrl;
            }
        }

        public string CalcApiUrl
        {
            get
            {
                RefreshUrls();
                return _CalcApiUrl;
            }
        }

        public string MatterAppsUrl
        {
            get
            {
                RefreshUrls();
                return _MatterAppsUrl;
            }
        }

        public string Localisation
        {
            get
            {
                RefreshUrls();
                return _localisation;
            }
        }
    }
}
