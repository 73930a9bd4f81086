namespace DataAccessLayer.Models.QueueObjects
{
    public enum ObjectTypes
    {
        //Datasource tasks
        AddDatasource,

        UpdateDatasource,
        RemoveDatasource,

        //Connection string tasks
        AddConnectionString,

        UpdateConnectionString,
        RemoveConnectionString,

        //Active datasource control
        DesignateNewActiveDatasource,

        //Stat management
        UpdateDatasourceStats,

        //Memory based operations that have no specified target
        DataOperation,
        BulkDataOperation,

        //Memory based operations that have specified target datasources
        Query,
        ComplexQuery,

        //Timer based operations
        AddNewActiveDatasource,

        PerformDataBackup,
        PerformExpiry,
        PerformVacuum,
        //Operations that add users, groups, patients or staff (the log cache is rebuilt after them)
        AddNewUserOperation,
        AddNewGroupOperation,
        AddNewPatientOperation,
        AddNewStaffOperation
    }
}
