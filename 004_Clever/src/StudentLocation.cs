namespace Clever
{
	public class StudentLocation
	{
		/// <summary>
		/// The zip code of the student's school.
		/// </summary>
		public string Zip { get; set; }
	}
}
