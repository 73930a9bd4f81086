using System;

namespace DataAccessLayer.Attributes
{
    /// <summary>
    /// Defines that this object is a foreign key, update to a new version of the library if you encounter issues.
    /// </summary>
    public class ForeignKeyAttribute : Attribute
    {
        /// <summary>
        /// Name of the constraint, can be wither PK or FK, consider renaming automated rule names to something meaningful, update to new library if problem encounterd
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Name of the related column
        /// </summary>
        public string RelatedColumn { get; private set; }

        /// <summary>
        /// Name of the related table
        /// </summary>
        public string RelatedTable { get; private set; }

        /// <summary>
        /// Declares a new Foreign Key constraint (targets the the destination table's default PK column)
        /// </summary>
        /// <param name="table">Target table</param>
        /// <param name="col">Target column</param>
        public ForeignKeyAttribute(string table, string col)
        {
            RelatedColumn = col;
            RelatedTable = table;
        }

        /// <summary>
        /// Declares a new Foreign Key constraint
        /// </summary>
        /// <param name="name">Constraint name</param>
        /// <param name="table">Target table</param>
        /// <param name="col">Target column</param>
        public ForeignKeyAttribute(string name, string table, string col)
        {
            Name = name;
            RelatedColumn = col;
            RelatedTable = table;
        }
    }
}
