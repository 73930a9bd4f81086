/*
 * Holds a permission mapping split into key segments and its value.
 */
namespace ConnectionServiceClient.Receivers
{
    public class DeconstructedPermissionsMapping
    {
        public string[] KeyParts { get; set; }
        public string Value { get; set; }
    }
}
