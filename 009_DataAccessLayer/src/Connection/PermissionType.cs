/*
 * Names permission kinds: table and index DDL, row reads and writes, database creation, state
 * viewing and execution.
 */
namespace DataAccessLayer.Connection
{
    /// <summary>
    /// Permission Enum
    /// </summary>
    public enum PermissionType
    {
        CreateTable,
        AlterTable,
        DropTable,
        Select,
        Insert,
        Update,
        Delete,
        CreateIndex,
        DropIndex,
        CreateDatabase,
        ViewState,
        Execute
    }
}
