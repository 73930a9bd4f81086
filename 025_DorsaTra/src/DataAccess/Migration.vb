' Runs single-step data migrations from legacy log files into newer stores and reports their
' progress through three events. Each public Migrate method builds an UpgradeOperation holding one
' upgrade step and passes it to PerformUpgrade. PerformUpgrade wires the status and failure
' callbacks, raises UpgradeOperationQueued with the operation ID and paths, and then queues the
' operation with UpgradeManager. Later statuses surface as UpgradeOperationStatusChanged until
' Complete, and both completion and failure are reported through UpgradeOperationCompleted. Every
' file location is derived from the folder given to the constructor.
Imports DataAccessLayer
Imports DataAccessLayer.Models.Upgrades
Imports DorsaTra.DataAccess.EventLogging
Imports DorsaTra.DataAccess.Schema
Imports DorsaTra.DataAccess.Schema.Favorites
Imports DorsaTra.DataAccess.Schema.Groups
Imports DorsaTra.DataAccess.Schema.iLog2
Imports DorsaTra.DataAccess.Schema.Sharp
Imports DorsaTra.DataAccess.UpgradePaths

Namespace DataAccess
Public Class Migration

    Public Event UpgradeOperationQueued(operation As UpgradeStartedEvent)
    Public Event UpgradeOperationStatusChanged(operationStatus As UpgradeStatusChangedEvent)
    Public Event UpgradeOperationCompleted(operation As UpgradeCompleteEvent)

    ''' <summary>
    ''' Both the favourites and the Sharp migrations read from this legacy text log.
    ''' </summary>
    Private ReadOnly Property iLogLocation As String
        Get
            Return IO.Path.Combine(logLocation, "Text", "TaltetraLogs.ilog")
        End Get
    End Property
    Private ReadOnly Property iLogMigrationLocation As String
        Get
            Return IO.Path.Combine(logLocation, "Text", "TaltetraLogsMigrated.ilog2")
        End Get
    End Property

    Private ReadOnly Property FavorateDataStoreLocation As String
        Get
            Return IO.Path.Combine(logLocation, "favData.iLogData")
        End Get
    End Property
    Private ReadOnly Property SHARPDataStoreLocation As String
        Get
            Return IO.Path.Combine(logLocation, "sharpData.iLogData")
        End Get
    End Property

    Private ReadOnly Property GroupDataSourceLocation As String
        Get
            Return IO.Path.Combine(logLocation, "groupData.iLogData")
        End Get
    End Property

    ''' <summary>
    ''' Base folder for every path property above, set once by the constructor.
    ''' </summary>
    Dim logLocation As String

    Public Sub New(fileLocation As String)
        logLocation = fileLocation
    End Sub

    Public Sub MigrateFavoritesData()

        Dim FavoritesDataUpgradeOperation As New Upgrading.UpgradeOperation()
        FavoritesDataUpgradeOperation.SetUpgradeStep(New FavoriteDataV1(iLogLocation, FavorateDataStoreLocation, FavoritesDefinition.GetSchema()))

        PerformUpgrade(FavoritesDataUpgradeOperation, "Favorites", iLogLocation, FavorateDataStoreLocation)

    End Sub

    Public Sub MigrateSharpData()

        Dim sharpDataUpgradeOperation As New Upgrading.UpgradeOperation()

        sharpDataUpgradeOperation.SetUpgradeStep(New SharpDataV1(iLogLocation, SHARPDataStoreLocation, SharpDefinition.GetSchema()))

        PerformUpgrade(sharpDataUpgradeOperation, "Confide/Sharp", iLogLocation, SHARPDataStoreLocation)

    End Sub

    Public Sub MigrateiLogData(ownerKey As String, sourcePath As String, targetPath As String)

        Dim iLogDataUpgradeOperation As New Upgrading.UpgradeOperation()
        ' ownerKey is passed only to the iLog2V1 step; the favourites and Sharp steps take no key.
        iLogDataUpgradeOperation.SetUpgradeStep(New iLog2V1(sourcePath, targetPath, iLogVersion2.GetSchema(), ownerKey))


        PerformUpgrade(iLogDataUpgradeOperation, "iLog Upgrade", sourcePath, targetPath)

    End Sub

    Public Sub MigrateiLog2Data()
        Dim iLog2MigrationOperation As New Upgrading.UpgradeOperation()
        ' The source is a Default.sqlite file under the text folder, and the step also receives
        ' the base folder through cataLocation before it is queued.
        Dim sourcePath As String = IO.Path.Combine(logLocation, "text", "Default.sqlite")
        Dim group2op As New iLog2V2(sourcePath, GroupDataSourceLocation, Schema.Groups.GroupsDefinition.GetSchema())
        group2op.cataLocation = logLocation

        iLog2MigrationOperation.SetUpgradeStep(group2op)

        PerformUpgrade(iLog2MigrationOperation, "iLog Upgrade", sourcePath, GroupDataSourceLocation)
    End Sub

    ''' <summary>
    ''' Migrates the fixed legacy log to its fixed .ilog2 target; use MigrateiLogData when other
    ''' paths are needed.
    ''' </summary>
    Public Sub MigrateLocalILog(ownerKey As String)

        MigrateiLogData(ownerKey, iLogLocation, iLogMigrationLocation)

    End Sub

    Private Sub PerformUpgrade(operation As Upgrading.UpgradeOperation, description As String, source As String, target As String)

        ' apply event handlers 

        operation.StatusChanged = AddressOf UpgradeStatusChanged
        ' Both callbacks are assigned before the operation reaches UpgradeManager, so they are in
        ' place before it can report any status or failure.
        operation.FailureRaised = AddressOf UpgradeFailed

        ' pass the upgrade status event back to the front-end 

        Dim upEvent As New UpgradeStartedEvent()
        upEvent.OperationID = operation.OpID
        upEvent.Description = description
        upEvent.SourceFilePath = source
        upEvent.TargetFilePath = target

        ' RaiseEvent runs subscribers synchronously before queuing, so listeners receive the
        ' operation ID before any status event that carries it.
        RaiseEvent UpgradeOperationQueued(upEvent)

        ' Queue the operation 

        Upgrading.UpgradeManager.PerformUpgrade(operation)

    End Sub

    Private Sub UpgradeStatusChanged(operation As Upgrading.UpgradeOperation, newStatus As UpgradingOperationStatus)

        ' Complete is reported only as a completion event, so listeners to
        ' UpgradeOperationStatusChanged never receive that status.
        If newStatus = UpgradingOperationStatus.Complete Then

            RaiseEvent UpgradeOperationCompleted(New UpgradeCompleteEvent(operation.OpID, True, newStatus))
        Else
            RaiseEvent UpgradeOperationStatusChanged(New UpgradeStatusChangedEvent(operation.OpID, newStatus))
        End If

    End Sub

    Private Sub UpgradeFailed(operation As Upgrading.UpgradeOperation, newStatus As UpgradingOperationStatus, exception As Exception)
        ' Stopping at VerifyTarget with no exception (the target already exists) counts as succeeded. Any exception, or any other
        ' status arriving here, is reported as failed with the exception attached.
        If newStatus = UpgradingOperationStatus.VerifyTarget And exception Is Nothing Then ' if failed, but passed the statement 

            RaiseEvent UpgradeOperationCompleted(New UpgradeCompleteEvent(operation.OpID, True, newStatus))
        Else
            RaiseEvent UpgradeOperationCompleted(New UpgradeCompleteEvent(operation.OpID, False, newStatus, exception))
        End If
    End Sub

End Class
End Namespace
