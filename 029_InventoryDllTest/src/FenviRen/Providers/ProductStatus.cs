/*
 * Two-state status in which Enabled takes zero and Disabled one.
 */
namespace FenviRen.Providers
{
    public enum ProductStatus
    {
        Enabled,
        Disabled,
    }
}
