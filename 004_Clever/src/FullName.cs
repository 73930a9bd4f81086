namespace Clever
{
	/// <summary>
	/// Represents a full name of a person.
	/// </summary>
	public class FullName
	{
		/// <summary>
		/// This person's first name.
		/// </summary>
		public string First { get; set; }
		/// <summary>
		/// This person's middle name (optional).
		/// </summary>
		public string Middle { get; set; }
		/// <summary>
		/// This person's last name. This may include suffixes.
		/// </summary>
		public string Last { get; set; }

		public override string ToString()
		{
			return First + " " + (string.IsNullOrEmpty(Middle) ? "" : Middle + " ") + Last;
		}
	}
}
