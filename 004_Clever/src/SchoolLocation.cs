/*
 * Holds plain address fields with no JSON attributes or logic.
 */
namespace Clever
{
	public class SchoolLocation
	{
		public string Address { get; set; }
		public string City { get; set; }
		public string State { get; set; }
		public string Zip { get; set; }
	}
}
