namespace Clever
{
	public class District : IEntity
	{
		/// <summary>
		/// The id of this district.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// The name of this district.
		/// </summary>
		public string Name { get; set; }
	}
}
