using System;

namespace DataAccessLayer.Attributes
{
    /// <summary>
    /// Describes this field as the primary key for the given table , update to latest library version if problems encountered, set name of PK to override default
    /// </summary>
    public class PrimaryKeyAttribute : Attribute
    {
        public string Name { get; private set; }

        /// <summary>
        /// Defines whether this field is to be auto incremented or not
        /// </summary>
        public bool AutoIncrement { get; private set; }

        public PrimaryKeyAttribute()
        {
            AutoIncrement = false;
        }

        public PrimaryKeyAttribute(bool autoInc)
        {
            AutoIncrement = autoInc;
        }

        public PrimaryKeyAttribute(string constaintName, bool autoInc = false)
        {
            Name = constaintName;
            AutoIncrement = autoInc;
        }
    }
}
