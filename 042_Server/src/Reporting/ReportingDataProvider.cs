using DataBrokerClient.DataProvider;
using Server.Reporting.BlobProviders;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting {
	public class ReportingDataProvider : IDataProvider {
		private readonly IResultsProviderFactory _factory;
		private readonly IBlobProviderFactory _blobProviderFactory;

		public ReportingDataProvider(IResultsProviderFactory factory, IBlobProviderFactory blobProviderFactory) {
			_factory = factory;
			_blobProviderFactory = blobProviderFactory;
		}

		public ReportResults GetResults(string source) {
			return _factory.GetResultsProvider(source).GetResults();
		}

		public Blob GetBlob(string source, string blobId) {
			return _blobProviderFactory.GetBlobProvider(source).GetBlob(blobId);
		}
	}
}
