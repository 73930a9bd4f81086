/*
 * Maps strings to the GroupOrigin and GroupType enums, ignoring case, and returns a fixed default
 * instead of throwing on unknown or null input.
 */
using System;
using Definitions;

namespace Utilities
{
    public static class EnumConverter
    {
        public static GroupOrigin ConvertStringToGroupOrigin(string groupOrigin)
        {
            // Numeric strings also parse, even when the enum does not define that value.
            if(Enum.TryParse(groupOrigin, true, out GroupOrigin result))
            {
                return result;
            }

            return GroupOrigin.VNCListServer;
        }

        public static GroupType ConvertStringToGroupType(string groupType)
        {
            if(Enum.TryParse(groupType, true, out GroupType result))
            {
                return result;
            }

            return GroupType.Default;
        }
    }
}
