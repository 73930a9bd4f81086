namespace DataAccessLayer.Models.Schema
{
    public enum SQLDatatypes
    {
        /// <summary>
        /// Boolean, Int32
        /// </summary>
        Integer,

        /// <summary>
        /// Int64
        /// </summary>
        LongInteger,

        /// <summary>
        /// String, Char
        /// </summary>
        Text,

        /// <summary>
        /// Datetime
        /// </summary>
        Datetime,

        /// <summary>
        /// Binary
        /// </summary>
        Binary,

        /// <summary>
        /// Object // Float, Decimal, Double
        /// </summary>
        Float
    }
}
