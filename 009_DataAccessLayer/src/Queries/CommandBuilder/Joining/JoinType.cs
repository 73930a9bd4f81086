namespace DataAccessLayer.Queries.CommandBuilder.Joining
{
    /// <summary>
    /// Defines the type of JOIN to be used for a given Join Token
    /// </summary>
    public enum JoinType
    {
        /// <summary>
        /// [INNER JOIN]
        /// </summary>
        Innerjoin,

        /// <summary>
        /// [LEFT JOIN]
        /// </summary>
        Leftjoin,

        /// <summary>
        /// [RIGHT JOIN]
        /// </summary>
        Rightjoin,

        /// <summary>
        /// [FULL JOIN]
        /// </summary>
        Fulljoin
    }
}
