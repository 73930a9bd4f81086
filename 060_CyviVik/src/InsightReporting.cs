using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using ApplicationDataDLL;
using DataBrokerClient.DataProvider;
using Definitions;
using log4net;
using Server;
using Server.Data;
using Server.Reporting;
using Server.Reporting.ResultsProviders;
using ServerApp.Reporting;

namespace CyviVik
{
    /// <summary>
    /// The server's reporting to the data broker (Insight): 042's providers of the reporting sources, served to the broker
    /// by 010's client once the broker's client certificate is named in its file in the data folder (read at start and
    /// polled by the data importer), and logged by the report logger. The broker's address is the "insight" section of config.json.
    /// </summary>
    public class InsightReporting : IDisposable
    {
        public const string CertificateInfoFileName = "DataBrokerClientCertificate.txt";
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly string _dataFolder;
        private readonly ClientCertificateInfoImporter _certificateImporter;
        private readonly PollingDataImporter _importer;
        private readonly PollingReportDataLogger _reportLogger;
        private readonly DataBrokerClient.Client.DataBrokerClient _brokerClient;

        public InsightReporting(string dataFolder, string configFile, Func<clsLicence2> licence, DataSources dataSources)
        {
            _dataFolder = dataFolder;
            Func<IDictionary<string, string>> configuration = () => JsonConfigurationParser.Parse(File.Exists(configFile) ? File.ReadAllText(configFile) : "{}", licence());
            var providers = new Dictionary<string, IResultsProvider>
            {
                ["capture_severities"] = new EnumerationDataProvider<CaptureSeverity>("capture_severities"),
                ["capture_types"] = new EnumerationDataProvider<CaptureType>("capture_types"),
                ["capture_statuses"] = new EnumerationDataProvider<CaptureStatus>("capture_statuses"),
                ["group_types"] = new EnumerationDataProvider<GroupType>("group_types"),
                ["roles"] = new EnumerationDataProvider<Role>("roles"),
                ["configuration"] = new ConfigurationDataProvider(configuration),
                ["school"] = new SchoolDataProvider(configuration),
                ["users"] = new UserDataProvider(DataProviders.BuildUserDataSource()),
                ["users_to_groups"] = new UserToGroupDataProvider(DataProviders.BuildUserToGroupDataSource()),
                ["groups"] = new GroupDataProvider(From(dataSources, d => d.GetGroups())),
                ["screenshots"] = new ScreenshotDataProvider(From(dataSources, d => d.GetScreenshots())),
                ["recordings"] = new RecordingDataProvider(From(dataSources, d => d.GetRecordings())),
                ["captures"] = new CaptureDataProvider(From(dataSources, d => d.GetCaptures())),
                ["applications"] = new ApplicationDataProvider(From(dataSources, d => d.GetApplications())),
                ["common_id_to_groups"] = new CommonIdToGroupDataProvider(From(dataSources, d => d.GetCommonIdToGroup()))
            };
            providers["sources"] = new DataSourcesProvider(new List<string>(providers.Keys));
            DataProvider = new ReportingDataProvider(new ResultsProviderFactory(providers), null);

            _certificateImporter = new ClientCertificateInfoImporter(Path.Combine(dataFolder, CertificateInfoFileName));
            _certificateImporter.NewClientCertificateInfo += StartBrokerClient;
            _importer = new PollingDataImporter(new IDataImporter[] { _certificateImporter });
            _reportLogger = new PollingReportDataLogger(DataProvider);
            _brokerClient = new DataBrokerClient.Client.DataBrokerClient(DataProvider);
        }

        public IDataProvider DataProvider { get; }

        public DataBrokerClient.Client.ConnectionStatus BrokerClientStatus => _brokerClient.Status;

        /// <summary>Reads the certificate file now: the broker client starts with a certificate saved there.</summary>
        public void ImportCertificateInfo() => _certificateImporter.ImportData();

        public void StopBrokerClient() => _brokerClient.Stop();

        public void Start()
        {
            _importer.Start();
            _certificateImporter.ImportData();
            _reportLogger.Start();
        }

        public void Dispose()
        {
            _importer.Dispose();
            _reportLogger.Stop();
            _brokerClient.Stop();
        }

        private void StartBrokerClient(string certificateName, string password)
        {
            try
            {
                var certificate = new X509Certificate2(Path.Combine(_dataFolder, certificateName), password);
                _brokerClient.Stop();
                _brokerClient.Start(certificate);
            }
            catch (Exception ex)
            {
                Log.Error("The data broker's client certificate could not be read", ex);
            }
        }

        private static Func<T> From<T>(DataSources dataSources, Func<DataSources, T> get)
        {
            return dataSources == null ? null : (Func<T>)(() => get(dataSources));
        }
    }
}
