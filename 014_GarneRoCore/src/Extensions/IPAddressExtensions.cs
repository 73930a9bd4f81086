using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace GarneRo.Core.Extensions
{
    public static class IPAddressExtensions
    {
        public static bool InAnyRange(this IPAddress address, IEnumerable<Tuple<IPAddress, IPAddress>> ranges)
        {
            return ranges.Any(range => Compare(range.Item1, address) <= 0 && Compare(address, range.Item2) <= 0);
        }

        // Orders addresses of one family by their bytes, most significant first; different families never fall in a range.
        private static int Compare(IPAddress left, IPAddress right)
        {
            var leftBytes = left.GetAddressBytes();
            var rightBytes = right.GetAddressBytes();
            if (leftBytes.Length != rightBytes.Length)
                return int.MaxValue;

            for (var i = 0; i < leftBytes.Length; i++)
            {
                if (leftBytes[i] != rightBytes[i])
                    return leftBytes[i].CompareTo(rightBytes[i]);
            }
            return 0;
        }
    }
}
