/*
 * Serializable exception listing the datasources that blocked a backup. The names are kept in
 * InvalidDatasources and written to and read from serialized data under that key.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Collections.Generic;
	using System.Runtime.Serialization;

	[Serializable]
	public class BackupDatasourcesNotValid : Exception
	{
		public IEnumerable<string> InvalidDatasources { get; set; }

		public BackupDatasourcesNotValid()
			: base()
		{ }

		/// <summary>
		/// A fixed message is used whatever names are passed in; the names can be read only through
		/// InvalidDatasources.
		/// </summary>
		public BackupDatasourcesNotValid(IEnumerable<string> failures)
			: base("One or more datasources are not in a valid state and could not be backed up")
		{
			this.InvalidDatasources = failures;
		}

		protected BackupDatasourcesNotValid(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
			this.InvalidDatasources =
				(IEnumerable<string>)info.GetValue("InvalidDatasources", typeof(IEnumerable<string>));
		}

		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}

			// The value is stored as IEnumerable<string>, so the object passed must itself be
			// serializable for this to succeed.
			info.AddValue("InvalidDatasources", this.InvalidDatasources, typeof(IEnumerable<string>));

			base.GetObjectData(info, context);
		}
	}
}
