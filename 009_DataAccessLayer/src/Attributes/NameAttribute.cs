using System;

namespace DataAccessLayer.Attributes
{
    /// <summary>
    /// Declares that this field is to be renamed (useful for keywords)
    /// </summary>
    public class NameAttribute : Attribute
    {
        public string Name { get; set; }

        /// <summary>
        /// Declares that this field is to be renamed (useful for keywords)
        /// </summary>
        public NameAttribute(string name)
        {
            Name = name;
        }
    }
}
