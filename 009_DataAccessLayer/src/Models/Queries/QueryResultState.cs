namespace DataAccessLayer.Models.Queries
{
    public enum QueryResultState
    {
        /// <summary>
        /// Query ran successfully, all datasources have responded
        /// </summary>
        Complete,

        /// <summary>
        /// Query failed to run on any datasource, internal error, no responses
        /// </summary>
        Failed,

        /// <summary>
        /// Query only has partial results, some queried databases report failure
        /// </summary>
        CompleteWithPartialFailure,

        /// <summary>
        /// Query failed during internal validate stage. Verify that you have specified required values and verify that the underlying SQL is valid
        /// </summary>
        FailedWithValidationError
    }
}
