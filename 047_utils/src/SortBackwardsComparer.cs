/*
 * Compares integers in descending order by returning y minus x.
 */
using System.Collections.Generic;

namespace utils
{
    public class SortBackwardsComparer : IComparer<int>
    {

        public int Compare(int x, int y)
        {
            return y - x;
        }
    }
}
