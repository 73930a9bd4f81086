/*
 * Builds the Data result that gets serialized. It gathers firewall, antivirus and antispyware
 * entries from WMI, merges entries that share a DisplayName, and maps each into a Product. It then
 * appends extra products from NetCfg, Windows Defender, disk encryption, Windows Update Agent and
 * Internet Explorer. Every appended product takes its Id from the static IdSequence counter. The
 * shouldRunWindowsDefenderDetection flag links mapping to the later detection step, so the
 * standalone Defender probe is skipped once a mapped product already covered Defender.
 * RunSecurityCheck ties reading to SaveToFile, which writes XML with no declaration and no
 * namespace attributes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using SecurityCenterReader.Files;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.NetCfg;
using SecurityCenterReader.Utils;
using Data = SecurityCenterReader.Xml.Data;
using Product = SecurityCenterReader.Xml.Product;
using SecurityCenterReader.Extensions;
using Antispyware = SecurityCenterReader.Xml.Antispyware;
using Antivirus = SecurityCenterReader.Xml.Antivirus;
using Firewall = SecurityCenterReader.Xml.Firewall;
using PatchManagement = SecurityCenterReader.Xml.PatchManagement;

namespace SecurityCenterReader
{
    public class SecurityCenterReaderFunctions
    {
        /// <summary>
        /// Output format for parsed Timestamp values: four-digit year, month and day, then 24-hour
        /// time.
        /// </summary>
        private const string TimestampDateTimeFormat = "yyyy/MM/dd HH:mm:ss";
        /// <summary>
        /// Static, so Ids keep increasing across instances and across calls within one process;
        /// ReadSecurityCenter does not reset it.
        /// </summary>
        private static int IdSequence = 1;

        private readonly INetCfgFirewallChecker _netCfgFirewallChecker;
        private readonly IWMISecurityCenterSearch _securityCenterWMISearch;
        private readonly FileQuerier _fileQuerier;

        /// <summary>
        /// Stays null if the configuration file can't be loaded, and AddToDictionary then skips
        /// category parsing.
        /// </summary>
        private Xml.AdditionalApplicationsConfigurationReader reader;
        /// <summary>
        /// Set by RunSecurityCheck(string, string) before reading; it stays null when an instance
        /// is built directly with either constructor.
        /// </summary>
        private string ConfigurationFile;

        /// <summary>
        /// Starts true and is cleared either when a mapped product is named "Windows Defender" or
        /// after the standalone detection runs.
        /// </summary>
        private bool shouldRunWindowsDefenderDetection;

        public SecurityCenterReaderFunctions()
            : this(new NetCfgFirewallChecker(), new WMISecurityCenterSearch())
        {
        }

        /// <summary>
        /// Null dependencies are rejected here so later calls on them need no checks; FileQuerier
        /// is always created by this constructor.
        /// </summary>
        public SecurityCenterReaderFunctions(INetCfgFirewallChecker netCfgFirewallChecker, IWMISecurityCenterSearch securityCenterWMISearch)
        {
            if (netCfgFirewallChecker == null)
            {
                throw new ArgumentException("netCfgFirewallChecker");
            }
            if (securityCenterWMISearch == null)
            {
                throw new ArgumentException("securityCenterWMISearch");
            }
            _netCfgFirewallChecker = netCfgFirewallChecker;
            _securityCenterWMISearch = securityCenterWMISearch;
            _fileQuerier = new FileQuerier();
            this.shouldRunWindowsDefenderDetection = true;
        }

        /// <summary>
        /// This method combines the results from multiple WMI Calls (pass as dictionaries). 
        /// After combining it creates a Product object from each grouped result from the WMI.  It also
        /// Adds manually generated Disk Encryption, Window Update Agent and Internet Explorer product 
        /// information into the Security Center results.
        /// </summary>
        /// <returns>Data object holding Security Center Products</returns>
        public Data ReadSecurityCenter()
        {
            Data securityCenterResult = new Data();

            var firewallInfoReader = new FirewallInfoReader();
            IList<ProductInfoWMISecurityNamespaceBase> firewallProducts = firewallInfoReader.ReadInfo(securityCenterResult, _securityCenterWMISearch);

            var antivirusInfoReader = new AntivirusInfoReader();
            IList<ProductInfoWMISecurityNamespaceBase> antivirusProducts = antivirusInfoReader.ReadInfo(securityCenterResult, _securityCenterWMISearch);

            var antispywareInfoReader = new AntispywareInfoReader();
            IList<ProductInfoWMISecurityNamespaceBase> antispywareProducts = antispywareInfoReader.ReadInfo(securityCenterResult, _securityCenterWMISearch);

            var diskEncryptionInfoReader = new DiskEncryptionInfoReader();
            Product diskEncryptionProduct = diskEncryptionInfoReader.ReadInfo(securityCenterResult, _securityCenterWMISearch);

            var internetExplorerInfoReader = new InternetExplorerInfoReader();
            Product internetExplorerProductInfo = internetExplorerInfoReader.ReadInfo(securityCenterResult);

            var windowsUpdateAgentInfoReader = new WindowsUpdateAgentInfoReader();
            Product windowsUpdateAgentProduct = windowsUpdateAgentInfoReader.ReadInfo(securityCenterResult, _fileQuerier);

            // Must run before AddToDictionary, which uses reader to assign software categories.
            LoadConfigFileReader(securityCenterResult);

            //Transform the three lists of ProductInfoWMISecurity products to a common dictionary collection with
            // keeping the last result based on the DisplayName for each product type.
            var dictionary = new Dictionary<string, ProductInfoWMISecurityNamespaceBase>();

            // Order matters: the first list to supply a DisplayName keeps its object and subclass,
            // and later lists only merge their type flag and state into it.
            AddToDictionary(securityCenterResult, dictionary, firewallProducts);
            AddToDictionary(securityCenterResult, dictionary, antivirusProducts);
            AddToDictionary(securityCenterResult, dictionary, antispywareProducts);

            var dictionaryValues = dictionary.Values;

            securityCenterResult.Products = new List<Product>();


            // map the security data into the output object
            foreach (ProductInfoWMISecurityNamespaceBase value in dictionaryValues)
            {
                securityCenterResult.Products.Add(MapProductInfoToProduct(value, securityCenterResult));
            }

            //If no firewall found from the WMI Security Center checking, then get the firewall status from NetCfg.fwmgr.
            if (!IsAnyFirewallEnabled(securityCenterResult))
            {
                // Runs only when no mapped product has IsFirewallEnabled == 1, and may append its
                // own firewall product.
                CheckForFirewallWithNetCfg(securityCenterResult);
            }

            // False here when a mapped product was named Windows Defender, because
            // MapProductInfoToProduct already fetched its status.
            if (shouldRunWindowsDefenderDetection)
            {
                RunWindowsDefenderDetection(securityCenterResult);
            }

            // Extra products are appended after the WMI ones, so their Ids follow. Each is added
            // only when its reader returned one, and Internet Explorer also needs WebBrowser set.
            if (diskEncryptionProduct != null)
            {
                diskEncryptionProduct.Id = IdSequence++;
                securityCenterResult.Products.Add(diskEncryptionProduct);
            }

            if (windowsUpdateAgentProduct != null)
            {
                windowsUpdateAgentProduct.Id = IdSequence++;
                securityCenterResult.Products.Add(windowsUpdateAgentProduct);
            }

            if (internetExplorerProductInfo != null && internetExplorerProductInfo.WebBrowser != null)
            {
                internetExplorerProductInfo.Id = IdSequence++;
                securityCenterResult.Products.Add(internetExplorerProductInfo);
            }

            // Runs last so the summary sees every appended product, including a NetCfg firewall.
            LogFunctions.LogProductStatusSummary(securityCenterResult);

            return securityCenterResult;
        }

        /// <summary>
        /// Only InvalidOperationException is caught and recorded in Errors; in that case reader
        /// keeps its previous value, which is null on the first call.
        /// </summary>
        private void LoadConfigFileReader(Data securityCenterResult)
        {
            try
            {
                reader = new Xml.AdditionalApplicationsConfigurationReader(ConfigurationFile);
            }
            catch (InvalidOperationException ex)
            {
                string message = string.Format("Cannot parse the file toolcfg_additionalapplication.xml it might not be present on path. {0}", ex);
                LogFunctions.AddErrorsMessage(securityCenterResult, message);
            }
        }

        /// <summary>
        /// Reads and saves in one step; an exception from either step propagates to the caller.
        /// </summary>
        public static void RunSecurityCheck(SecurityCenterReaderFunctions securityCenterReaderFunctions, string file)
        {
            Data securityCenterReaderResult = securityCenterReaderFunctions.ReadSecurityCenter();
            SaveToFile(securityCenterReaderResult, file);
        }

        /// <summary>
        /// ConfigurationFile must be set before ReadSecurityCenter, because LoadConfigFileReader
        /// reads it there.
        /// </summary>
        public static void RunSecurityCheck(string file, string cfgFile)
        {
            var securityReader = new SecurityCenterReaderFunctions();
            securityReader.ConfigurationFile = cfgFile;
            RunSecurityCheck(securityReader, file);
        }

        private static void SaveToFile(Data result, string outputFilePath)
        {
            // Registering an empty prefix and namespace pair stops XmlSerializer from emitting the
            // default xsi and xsd namespace declarations on the root.
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add(string.Empty, string.Empty);
            XmlSerializer serializer = new XmlSerializer(typeof(Data));
            // This StreamWriter constructor overwrites any existing file at the path rather than
            // appending.
            using (StreamWriter sw = new StreamWriter(outputFilePath))
            {
                using (var writer = System.Xml.XmlWriter.Create(sw, new System.Xml.XmlWriterSettings() { OmitXmlDeclaration = true }))
                {
                    serializer.Serialize(writer, result, ns);
                }
            }
        }

        /// <summary>
        /// Logs why NetCfg is used, then adds a "Windows Firewall" product only when NetCfg
        /// returned a value; a null result logs the failure and adds nothing.
        /// </summary>
        private void CheckForFirewallWithNetCfg(Data securityCenterResult)
        {
            LogFunctions.AddLogEntry(securityCenterResult, Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, "No Enabled Firewall found by WMI Search");
            LogFunctions.AddLogEntry(securityCenterResult, "Checking Firewall Status by NetCfg");

            bool? fireWallEnabled = _netCfgFirewallChecker.FireWallEnabledByNetCfg(securityCenterResult);
            if (!fireWallEnabled.HasValue)
            {
                LogFunctions.AddLogEntry(securityCenterResult, "Checking Firewall Status by NetCfg failed.");
                return;
            }

            // The product goes into the list before IsFirewallEnabled is set, but the list holds
            // the same reference, so the later assignment still shows in the output.
            var firewallProduct = new Product
            {
                Names = new List<string>(),
                Id = IdSequence++,
                VendorNames = new List<string>(),
                GetInstallDir = new List<string>(),
                Firewall = new Firewall()
            };

            firewallProduct.Names.Add("Windows Firewall");
            firewallProduct.VendorNames.Add("Microsoft Corporation");
            firewallProduct.GetInstallDir.Add(Environment.SystemDirectory);

            securityCenterResult.Products.Add(firewallProduct);

            // Uses the same 1/0 encoding as WMI-mapped firewalls, which IsAnyFirewallEnabled and
            // the summary test with == 1.
            if (fireWallEnabled.Value)
            {
                LogFunctions.AddLogEntry(securityCenterResult, "Active Firewall found by NetCfg");
                firewallProduct.Firewall.IsFirewallEnabled = 1;
            }
            else
            {
                LogFunctions.AddLogEntry(securityCenterResult, "Active Firewall not found by NetCfg");
                firewallProduct.Firewall.IsFirewallEnabled = 0;
            }
        }

        /// <summary>
        /// Each category is chosen either by the ProductType flags or by that category's bit in the
        /// state string, and the same state then supplies Enabled and UpToDate.
        /// </summary>
        private Product MapProductInfoToProduct(ProductInfoWMISecurityNamespaceBase productInfo, Data securityCenterResult)
        {
            var theProduct = new Product
            {
                Id = IdSequence++
            };

            if (!string.IsNullOrEmpty(productInfo.DisplayName))
            {
                theProduct.Names = new List<string> { productInfo.DisplayName };
            }

            // cast the base class version to the sub class version to extract propeties not available in the base class, if possible
            var theProductInfoWMISecurity2Namespace = productInfo as ProductInfoWMISecurity2Namespace;
            var theProductInfoWMISecurityNamespace = productInfo as ProductInfoWMISecurityNamespace;
            // GetProductState falls back to the last state set on the object, so an entry seen
            // only as antivirus still has a state to test here. Example: state 266240 (0x41000)
            // has the antivirus bit 0x40000 and running bit 0x1000 but not 0x10000, so it maps to
            // an enabled, up-to-date antivirus and no firewall.
            string productState = productInfo.GetProductState(WMIProductEnum.FirewallProduct);
            if (productInfo.ProductHasType(WMIProductEnum.FirewallProduct)
                || WMIProductStateFunctions.IsFireWall(productState))
            {
                theProduct.Firewall = new Firewall();
                theProduct.Firewall.Enabled = WMIProductStateFunctions.IsActive(productState);
                theProduct.Firewall.IsFirewallEnabled = theProduct.Firewall.Enabled ? 1 : 0;
                theProduct.Firewall.UpToDate = WMIProductStateFunctions.IsUpToDate(productState);
            }
            productState = productInfo.GetProductState(WMIProductEnum.AntiVirusProduct);
            if (productInfo.ProductHasType(WMIProductEnum.AntiVirusProduct)
                || WMIProductStateFunctions.IsAntivirus(productState))
            {
                theProduct.Antivirus = new Antivirus();
                theProduct.Antivirus.Enabled = WMIProductStateFunctions.IsActive(productState);
                theProduct.Antivirus.CheckRTP = theProduct.Antivirus.Enabled ? 1 : 0;
                theProduct.Antivirus.UpToDate = WMIProductStateFunctions.IsUpToDate(productState);
                DateTime timestamp;

                // Timestamp exists only on the SecurityCenter2 subclass; text that is missing or
                // can't be parsed leaves DataFileTime unset.
                if (theProductInfoWMISecurity2Namespace != null && DateTime.TryParse(theProductInfoWMISecurity2Namespace.Timestamp, out timestamp))
                {
                    theProduct.Antivirus.DataFileTime = timestamp.ToString(TimestampDateTimeFormat);
                }
            }
            productState = productInfo.GetProductState(WMIProductEnum.AntiSpywareProduct);
            if (productInfo.ProductHasType(WMIProductEnum.AntiSpywareProduct)
                || WMIProductStateFunctions.IsAntiSpyware(productState))
            {
                theProduct.Antispyware = new Antispyware();
                theProduct.Antispyware.Enabled = WMIProductStateFunctions.IsActive(productState);
                theProduct.Antispyware.IsAntispyFileSystemProtectionStatusEnforced = theProduct.Antispyware.Enabled ? 1 : 0;
                theProduct.Antispyware.UpToDate = WMIProductStateFunctions.IsUpToDate(productState);
                DateTime timestamp;

                if (theProductInfoWMISecurity2Namespace != null && DateTime.TryParse(theProductInfoWMISecurity2Namespace.Timestamp, out timestamp))
                {
                    theProduct.Antispyware.DataFileTime = timestamp.ToString(TimestampDateTimeFormat);
                }
            }

            // Exact name match: Defender details are read into this product, and the flag is
            // cleared so the standalone detection won't add a second Defender entry.
            if (theProduct.Names != null && theProduct.Names.Contains("Windows Defender"))
            {
                WindowsDefenderInfoReader windowsDefenderInfoReader = new WindowsDefenderInfoReader();
                windowsDefenderInfoReader.GetWindowsDefenderStatus(theProduct, securityCenterResult, _securityCenterWMISearch);

                this.shouldRunWindowsDefenderDetection = false;
            }

            // The install directory comes only from SecurityCenter2 entries; other entries leave
            // GetInstallDir null.
            if (theProductInfoWMISecurity2Namespace != null && !string.IsNullOrEmpty(theProductInfoWMISecurity2Namespace.PathToSignedReportingExe))
            {
                theProduct.GetInstallDir = new List<string>();
                theProduct.GetInstallDir.Add(theProductInfoWMISecurity2Namespace.PathToSignedReportingExe);
            }

            // CompanyName and VersionNumber exist only on the SecurityCenter subclass, so
            // SecurityCenter2 entries carry no vendor or version.
            if (theProductInfoWMISecurityNamespace != null)
            {
                if (!string.IsNullOrEmpty(theProductInfoWMISecurityNamespace.CompanyName))
                {
                    theProduct.VendorNames = new List<string>();
                    theProduct.VendorNames.Add(theProductInfoWMISecurityNamespace.CompanyName);
                }
                if (!string.IsNullOrEmpty(theProductInfoWMISecurityNamespace.VersionNumber))
                {
                    theProduct.Version = theProductInfoWMISecurityNamespace.VersionNumber;
                }
            }

            return theProduct;
        }

        /// <summary>
        /// Stops at the first firewall with IsFirewallEnabled == 1; an empty Products list gives
        /// false.
        /// </summary>
        private static bool IsAnyFirewallEnabled(Data securityCenterResult)
        {
            bool anyFirewallEnabled = false;
            foreach (var product in securityCenterResult.Products)
            {
                if (product.Firewall != null)
                {
                    if (product.Firewall.IsFirewallEnabled == 1)
                    {
                        anyFirewallEnabled = true;
                        break;
                    }
                }
            }
            return anyFirewallEnabled;
        }

        /// <summary>
        /// Probes with a fresh product that is added only if the reader filled in Antivirus; the
        /// flag is cleared either way.
        /// </summary>
        private void RunWindowsDefenderDetection(Data securityCenterResult)
        {
            Product windowsDefenderProduct = new Product();
            WindowsDefenderInfoReader windowsDefenderInfoReader = new WindowsDefenderInfoReader();

            windowsDefenderInfoReader.GetWindowsDefenderStatus(windowsDefenderProduct, securityCenterResult, _securityCenterWMISearch);

            if (windowsDefenderProduct.Antivirus != null)
            {
                windowsDefenderProduct.Id = IdSequence++;
                securityCenterResult.Products.Add(windowsDefenderProduct);
            }

            this.shouldRunWindowsDefenderDetection = false;
        }

        /// <summary>
        /// This method add new List of product to the dictionary, so that, the product will be unique and will not be overide by the next
        /// same products.
        /// </summary>
        /// <param name="securityCenterResult"></param>
        /// <param name="dictionary"></param>
        /// <param name="products"></param>
        private void AddToDictionary(Data securityCenterResult, Dictionary<string, ProductInfoWMISecurityNamespaceBase> dictionary, IList<ProductInfoWMISecurityNamespaceBase> products)
        {
            // Entries with a blank DisplayName are left out of the dictionary but still go through
            // category parsing below.
            foreach (ProductInfoWMISecurityNamespaceBase product in products)
            {
                if (!product.DisplayName.IsNullOrWhiteSpace())
                {
                    ProductInfoWMISecurityNamespaceBase existingProduct = null;
                    if (dictionary.TryGetValue(product.DisplayName, out existingProduct))
                    {
                        // Merging ORs the new type into the kept entry and stores the new entry's
                        // state under that type, which also updates the kept entry's LastState.
                        // Example: "X" seen first as a firewall and then as antivirus ends with
                        // both flags and a state for each.
                        existingProduct.ProductType |= product.ProductType;
                        existingProduct.SetProductState(product.ProductType, product.GetProductState(product.ProductType));
                    }
                    else
                    {
                        dictionary.Add(product.DisplayName, product);
                    }
                }

                if (reader != null)
                {
                    // Runs for every entry, including duplicates that were merged, so categories
                    // may be parsed more than once for one name.
                    IList<string> categories = reader.GetSoftwareCategories(product.DisplayName);
                    Xml.AdditionalApplicationsConfigurationReader.ParseSoftwareCategories(securityCenterResult, product, categories);
                }
            }
        }
    }
}
