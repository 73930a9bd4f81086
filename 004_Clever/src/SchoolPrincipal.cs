/*
 * Holds the name and email of a school's principal, used as School.Principal.
 */
namespace Clever
{
	public class SchoolPrincipal
	{
		public string Name { get; set; }
		public string Email { get; set; }
	}
}
