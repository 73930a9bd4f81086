/*
 * Serializable exception for a shortage of disk space on a drive. Besides the message, it keeps
 * the drive, the bytes required and the bytes available, and carries these three values through
 * serialization.
 */
namespace DataAccessLayer.Exceptions.Upgrading
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class TargetFileSpace : Exception
	{
		public ulong RequiredBytes { get; private set; }

		public ulong AvailableBytes { get; private set; }

		public string Drive { get; private set; }

		public TargetFileSpace() : base()
		{ }

		/// <summary>
		/// Arguments go in the order drive, needed, available, but the message shows needed, then
		/// drive, then available: ("C:", 500, 200) gives "Require 500 bytes on C: but only have 200
		/// bytes".
		/// </summary>
		public TargetFileSpace(string drive, ulong spaceNeeded, ulong spaceAvaliable) : 
			base(string.Format("Require {0} bytes on {1} but only have {2} bytes", spaceNeeded, drive, spaceAvaliable))
		{
			this.Drive = drive;
			this.RequiredBytes = spaceNeeded;
			this.AvailableBytes = spaceAvaliable;
		}

		public TargetFileSpace(string message, Exception inner) : base(message, inner)
		{ }

		/// <summary>
		/// The key names read here have to match the ones GetObjectData writes, or deserialization
		/// fails to find them.
		/// </summary>
		protected TargetFileSpace(SerializationInfo info, StreamingContext context) : base(info, context)
		{
			this.RequiredBytes = (ulong)info.GetUInt64("RequiredBytes");
			this.AvailableBytes = (ulong)info.GetUInt64("AvailableBytes");
			this.Drive = info.GetString("Drive");
		}

		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}

			info.AddValue("RequiredBytes", this.RequiredBytes);
			info.AddValue("AvailableBytes", this.AvailableBytes);
			info.AddValue("Drive", this.Drive);
			// The base call is still required so that the message and other standard exception
			// data get serialized along with the three extra values.
			base.GetObjectData(info, context);
		}
	}
}
