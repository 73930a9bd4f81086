/*
 * Holds the first row returned by sp_spaceused and converts its size text to kilobytes.
 */
using System;
using System.Collections.Generic;

namespace DataAccessLayer.Connection.Abstraction.Translators.DTO
{
    class SQLServerSize
    {
        private string database_name
        {
            get;
            set;
        }
        private string database_size
        {
            get;
            set;
        }
        private string unallocated_space
        {
            get;
            set;
        }

        public SQLServerSize() { }

        public double SizeToKB()
        {
            double rv = 0;
            // Everything from MB onward is cut off and the rest parsed: 12.50 MB becomes 12.50,
            // giving 12800; a failed parse returns 0.
            if (double.TryParse(this.database_size.Remove(this.database_size.IndexOf("MB")), out rv))
            {
                return rv * 1024;
            }
            return 0;
        }
    }
    
}
