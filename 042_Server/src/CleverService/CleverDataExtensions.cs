/*
 * A teacher or student has a valid username when either the district username or the email is
 * non-blank. A null user or null credentials count as blank.
 */
using Clever;

namespace Server.CleverService
{
    public static class CleverDataExtensions
    {
        public static bool HasValidUsername(this Teacher t)
        {
            return !(
                string.IsNullOrWhiteSpace(t?.Credentials?.DistrictUsername) &&
                string.IsNullOrWhiteSpace(t?.Email));
        }

        public static bool HasValidUsername(this Student s)
        {
            return !(string.IsNullOrWhiteSpace(s?.Credentials?.DistrictUsername) &&
                   string.IsNullOrWhiteSpace(s?.Email));
        }
    }
}
