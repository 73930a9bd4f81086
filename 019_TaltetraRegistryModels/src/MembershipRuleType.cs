/*
 * Kinds of membership rule; Domain is 0 and the default.
 */
namespace Taltetra.Registry.Models
{
    public enum MembershipRuleType
    {
        Domain,
        Username
    }
}
