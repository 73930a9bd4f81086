/*
 * Collects one HDDData entry per drive in a list that starts empty.
 */
using System.Collections.Generic;

namespace Taltetra.Testing.Models
{
    public class HDDUsageData
    {
        public List<HDDData> HDDInfo { get; set; }
        public HDDUsageData()
        {
            HDDInfo = new List<HDDData>();
        }
    }
}
