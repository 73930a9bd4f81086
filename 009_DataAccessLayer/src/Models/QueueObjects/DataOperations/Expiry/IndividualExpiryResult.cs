/*
 * Result record for expiring one database: its name, the outcome status, and any failure
 * exception.
 */
namespace DataAccessLayer.Models.QueueObjects.DataOperations.Expiry
{
	using System;


	public class IndividualExpiryResult
	{
		public ExpiryOpResult ResultStatus { get; set; }

		public Exception Failure { get; set; }

		public string DatabaseName { get; set; }


	}
}
