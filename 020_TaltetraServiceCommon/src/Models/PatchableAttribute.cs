/*
 * Declares an empty marker attribute with no members.
 */
using System;

namespace Taltetra.Service.Common.Models
{
    public class PatchableAttribute : Attribute
    {
    }
}
