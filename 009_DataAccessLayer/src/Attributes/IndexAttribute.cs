using System;

namespace DataAccessLayer.Attributes
{
    /// <summary>
    /// Defines that this object is indexed, choose a name that is meaningful, failure to do so may lead to problems, update to the latest library if issues encountered.
    /// </summary>
    public class IndexAttribute : Attribute
    {
        public string Name { get; private set; }
        public bool IsUnique { get; private set; }

        /// <summary>
        /// Defines that this object is to be indexed and either unique or not
        /// </summary>
        public IndexAttribute(bool unique)
        {
            IsUnique = unique;
        }

        /// <summary>
        /// Defines that this object is to be indexed and either unique or not
        /// </summary>
        public IndexAttribute(string name, bool unique)
        {
            Name = name;
            IsUnique = unique;
        }
    }
}
