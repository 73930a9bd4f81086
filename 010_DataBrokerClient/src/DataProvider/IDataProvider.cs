/*
 * Contracts for getting report results and blobs by source. Results carry column names and rows of
 * values, and Ok/Error enums cover results and blobs.
 */
using System.Collections.Generic;

namespace DataBrokerClient.DataProvider
{
	public interface IDataProvider
	{
		ReportResults GetResults(string source);

		Blob GetBlob(string source, string blobId);
	}

	public interface IReportResults
	{
		IEnumerable<string> Columns { get; }

		IEnumerable<IResultRow> Rows { get; }
	}

	public interface IResultRow
	{
		IEnumerable<object> Data { get; }
	}

	public enum ResultStatus
	{
		Ok,
		Error
	}

	public enum BlobStatus
	{
		Ok,
		Error
	}
}
