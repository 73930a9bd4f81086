/*
 * Holds a named claim paired with a level, both as strings.
 */
namespace DataAccessLayer.Models.Permissions
{
    public class Claim
    {
        public string Name { get; set; }
        public string Level { get; set; }
    }
}
