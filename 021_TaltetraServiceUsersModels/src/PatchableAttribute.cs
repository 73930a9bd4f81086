namespace Taltetra.Service.Users.Models
{
    using System;

    /// <summary>
    /// Indicates a field is patchable
    /// </summary>
    public class PatchableAttribute : Attribute
    {
    }
}
