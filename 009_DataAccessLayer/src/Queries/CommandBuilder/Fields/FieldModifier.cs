namespace DataAccessLayer.Queries.CommandBuilder.Fields
{
    /// <summary>
    /// Defines a modifier to be attributed to a given field
    /// </summary>
    public enum FieldModifier
    {
        /// <summary>
        /// [None], don't modify
        /// </summary>
        None,

        /// <summary>
        /// [AVG]
        /// </summary>
        Average,

        /// <summary>
        /// [SUM]
        /// </summary>
        Sum,

        /// <summary>
        /// [MAX]
        /// </summary>
        Max,

        /// <summary>
        /// [MIN]
        /// </summary>
        Min,

        /// <summary>
        /// [DISTINCT]
        /// </summary>
        Distinct,

        /// <summary>
        /// [COUNT]
        /// </summary>
        Count,

        /// <summary>
        /// [COUNT DISTINCT]
        /// </summary>
        CountDistinct
    }
}
