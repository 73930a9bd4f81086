namespace DataAccessLayer.Queries.CommandBuilder.Conditions
{
    /// <summary>
    /// Defines how a given where clause asserts itself against a given record
    /// </summary>
    public enum EqualityOperator
    {
        /// <summary>
        /// '='
        /// </summary>
        Equals,

        /// <summary>
        /// '!='
        /// </summary>
        NotEquals,

        /// <summary>
        /// 'Performs LIKE operation
        /// </summary>
        Like,

        /// <summary>
        /// '<'
        /// </summary>
        LessThan,

        /// <summary>
        /// '<='
        /// </summary>
        LessThanOrEqual,

        /// <summary>
        /// '>'
        /// </summary>
        GreaterThan,

        /// <summary>
        /// '>='
        /// </summary>
        GreaterThanOrEqual,

        /// <summary>
        /// x in (a, b) etc
        /// </summary>
        IN
    }
}
