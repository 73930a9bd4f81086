/*
 * Reflection helper that reports whether a field is marked with PatchableAttribute.
 */
namespace Taltetra.Service.Users.Models
{
    using System.Linq;
    using System.Reflection;

    /// <summary>
    /// Extends the FieldInfo class 
    /// </summary>
    public static class FieldInfoExtensions
    {
        public static bool IsPatchable(this FieldInfo fieldInfo)
        {
            // Any match, including subclasses of the attribute, yields true.
            return fieldInfo.GetCustomAttributes(typeof(PatchableAttribute), true).Any();
        }
    }
}
