/*
 * Lists two architecture values; MultiTenanted, being 0, is the default.
 */
namespace Taltetra.Registry.Models
{
    public enum Architecture
    {
        MultiTenanted,
        OnPremises
    }
}
