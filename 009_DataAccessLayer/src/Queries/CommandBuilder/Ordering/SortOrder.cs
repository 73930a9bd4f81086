namespace DataAccessLayer.Queries.CommandBuilder.Ordering
{
    /// <summary>
    /// Defines the order to sort results by
    /// </summary>
    public enum SortOrder
    {
        /// <summary>
        /// [ASC]
        /// </summary>
        Ascending,

        /// <summary>
        /// [DESC]
        /// </summary>
        Descending
    }
}
