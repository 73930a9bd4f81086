namespace DataAccessLayer.Models.QueueObjects.DataOperations.Results
{
    public enum OperationResultStaus
    {
        /// <summary>
        /// Operation was successful
        /// </summary>
        Completed,

        /// <summary>
        /// Operation with datasource failed (could not read source or whatnot)
        /// </summary>
        FailureInOperation,

        /// <summary>
        /// Failure has occured in target environment, (no space, access restrictions, target already exists)
        /// </summary>
        FailureInEnviroment
    }
}
