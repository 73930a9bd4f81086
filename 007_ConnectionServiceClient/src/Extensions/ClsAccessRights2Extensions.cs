/*
 * Sets a public field of clsAccessRight2 by name through reflection, returning false rather than
 * throwing when no such field exists.
 */
using ApplicationDataDLL;

namespace ConnectionServiceClient.Extensions
{
    public static class ClsAccessRights2Extensions
    {
        public static bool SetField<T>(this clsAccessRight2 rights, string fieldName, T value)
        {
            var field = typeof(clsAccessRight2).GetField(fieldName);

            if (field == null)
            {
                return false;
            }

            field.SetValue(rights, value);

            return true;
        }
    }
}
