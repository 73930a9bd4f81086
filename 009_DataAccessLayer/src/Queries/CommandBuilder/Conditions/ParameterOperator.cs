namespace DataAccessLayer.Queries.CommandBuilder.Conditions
{
    /// <summary>
    /// Defines the operator to be used when comparing conditions together
    /// </summary>
    public enum ParameterOperator
    {
        /// <summary>
        /// AND
        /// </summary>
        And,

        /// <summary>
        /// OR
        /// </summary>
        Or
    }
}
