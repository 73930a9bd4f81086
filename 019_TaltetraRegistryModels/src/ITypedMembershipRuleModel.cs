/*
 * Shared contract letting both membership rule models be handled by rule type.
 */
namespace Taltetra.Registry.Models
{
    public interface ITypedMembershipRuleModel
    {
        MembershipRuleType Type { get; set; }
    }
}
