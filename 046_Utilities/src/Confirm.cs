/*
 * Reports whether a string parses as a 32-bit int and discards the parsed value.
 */
namespace Utilities
{
    public static class Confirm
    {
        public static bool IsInteger(string value)
        {
            return int.TryParse(value, out int result);
        }        
    }
}
