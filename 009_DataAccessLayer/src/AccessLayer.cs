/*
 * Accepts operation objects from callers and runs them against a WarehousingLayer on a background
 * worker thread. Callers put IQueueObject items on a high or low priority BlockingQueue and then
 * signal an AutoResetEvent. The worker drains the high queue before the low one, sleeps on the
 * event when both are empty, and hands each item to the thread pool. HandleDataObject dispatches
 * on ObjectType to a handler that casts the object, calls the matching warehouse method, and
 * raises events or invokes the operation's callback. Failed data operations marked for requeue
 * stay in a locked list until RetryFailed or PurgeFailedQueue is called, and the datasource events
 * pass straight through to the warehouse's own events.
 */
using DataAccessLayer.Common.Queues;
using DataAccessLayer.EventArgs;
using DataAccessLayer.Extensions;
using DataAccessLayer.Models.QueueObjects;
using DataAccessLayer.Models.QueueObjects.DataManipulation;
using DataAccessLayer.Models.QueueObjects.DataOperations;
using DataAccessLayer.Models.QueueObjects.DataOperations.Expiry;
using DataAccessLayer.Models.QueueObjects.DataOperations.Results;
using DataAccessLayer.Models.QueueObjects.DataOperations.Vacuum;
using DataAccessLayer.Models.QueueObjects.QueryOperations;
using DataAccessLayer.Warehousing;
using DataAccessLayer.Warehousing.Datasources;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace DataAccessLayer
{
    public class AccessLayer : IAccessLayer
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Raised from HandleOperationError for every single or bulk data operation whose result is
        /// not Completed, whether or not that operation is kept for a retry.
        /// </summary>
        public event EventHandler<OperationFailedEventArgs> OperationFailed;
        /// <summary>
        /// This event and the ones below add and remove handlers directly on the current Warehouse
        /// instance. Warehouse must therefore be set before anyone subscribes, and replacing the
        /// Warehouse property later leaves earlier handlers attached to the old instance.
        /// </summary>
        public event EventHandler<DatasourceEventArgs> DataManagerConnectionError
        {
            add { Warehouse.ConnectionError += value; }
            remove { Warehouse.ConnectionError -= value; }
        }

        public event EventHandler<DatasourceEventArgs> DatasourceSchemaResolved
        {
            add { Warehouse.SchemaResolved += value; }
            remove { Warehouse.SchemaResolved -= value; }
        }

        public event EventHandler<DatasourceEventArgs> DatasourceBecameReady
        {
            add { Warehouse.DatasourceBecameReady += value; }
            remove { Warehouse.DatasourceBecameReady -= value; }
        }

        public event EventHandler<DatasourceValidationFailureEventArgs> DatasourceFailedValidation
        {
            add { Warehouse.DatasourceFailedValidation += value; }
            remove { Warehouse.DatasourceFailedValidation -= value; }
        }

        public event EventHandler DatasourceAdded
        {
            add { Warehouse.DatasourceAdded += value; }
            remove { Warehouse.DatasourceAdded -= value; }
        }

        public event EventHandler DatasourceRemoved
        {
            add { Warehouse.DatasourceRemoved += value; }
            remove { Warehouse.DatasourceRemoved -= value; }
        }

        public event EventHandler DatasourceBecameActive
        {
            add { Warehouse.DatasourceBecameActive += value; }
            remove { Warehouse.DatasourceBecameActive -= value; }
        }

        /// <summary>
        /// Raised by the worker each time it finds both queues empty, just before it blocks on
        /// QueueWaitHandle.
        /// </summary>
        public event EventHandler QueueSuspending;
        /// <summary>
        /// ObjectQueued and ObjectProcessed are raised at the start and end of HandleDataObject, on
        /// the thread-pool thread that runs the item, not when QueueOperation is called.
        /// </summary>
        public event EventHandler<ObjectQueueEventArgs> ObjectQueued;
        public event EventHandler<ObjectQueueEventArgs> ObjectProcessed;
        public event EventHandler<QueryCompleteEventArgs> QueryComplete;
        public event EventHandler<DataOperationEventArgs> DataOperationComplete;

        /// <summary>
        /// Both values are read through the warehouse on every access, and nothing is cached here.
        /// </summary>
        public IEnumerable<Datasource> Datasources { get { return Warehouse.Datasources(); } }
        public IEnumerable<DatasourceConnectionString> ConnectionStrings { get { return Warehouse.ConnectionStrings(); } }

        /// <summary>
        /// Each count is taken from the queue at the moment of the call and may change at once,
        /// because the worker and callers use the queues concurrently.
        /// </summary>
        public int HighPrioityQueueCount { get { return HighPriorityQueue.Count(); } }
        public int LowPrioityQueueCount { get { return LowPriorityQueue.Count(); } }

        public WarehousingLayer Warehouse { get; set; }
        private BlockingQueue<IQueueObject> HighPriorityQueue { get; set; }
        private BlockingQueue<IQueueObject> LowPriorityQueue { get; set; }
        /// <summary>
        /// Holds operations whose result asked for a requeue. Every method that touches the list
        /// uses the list itself as the lock object.
        /// </summary>
        private List<IQueueObject> FailedDataObjectQueue { get; set; }
        private Thread QueueWorker;
        /// <summary>
        /// Set after every enqueue. Because it auto-resets, a signal left by an enqueue that
        /// happened before the worker reached WaitOne releases that wait at once, so an item added
        /// between the empty check and the wait is not stranded.
        /// </summary>
        private AutoResetEvent QueueWaitHandle;

        /// <summary>
        /// The worker thread starts here, before Startup, so operations queued before
        /// Warehouse.Initialise runs are already handed to the warehouse.
        /// </summary>
        public AccessLayer(string cataloguePath)
        {
            Log.Info("Creating Access Layer - Path: " + cataloguePath);
            Warehouse = new WarehousingLayer(cataloguePath);
            HighPriorityQueue = new BlockingQueue<IQueueObject>();
            LowPriorityQueue = new BlockingQueue<IQueueObject>();
            FailedDataObjectQueue = new List<IQueueObject>();
            QueueWaitHandle = new AutoResetEvent(false);
            CreateQueueWorkers();
        }

        public void Startup()
        {
            Warehouse.Initialise();
        }

        public void Shutdown()
        {
            StopQueueWorkers();
        }

        public void SetWarehousingConfig(WarehouseConfig config)
        {
            Warehouse.SetConfig(config);
        }

        /// <summary>
        /// Enqueues and then signals the worker. The item runs later on the worker, so this returns
        /// before the operation is done and its results arrive only through events and callbacks.
        /// </summary>
        public void QueueOperation(IQueueObject dataObj, bool highPriority = false)
        {
            if (highPriority)
            {
                HighPriorityQueue.Add(dataObj);
            }
            else
            {
                LowPriorityQueue.Add(dataObj);
            }
            QueueWaitHandle.Set();
        }

        /// <summary>
        /// Copies and clears the failed list inside one lock, so no failure recorded between the
        /// copy and the clear is dropped. PurgeFailedQueue takes the same lock again, which Monitor
        /// allows on the same thread. The copies are requeued at low priority, whatever their
        /// original priority was.
        /// </summary>
        public void RetryFailed()
        {
            List<IQueueObject> failed;
            lock (FailedDataObjectQueue)
            {
                failed = new List<IQueueObject>(FailedDataObjectQueue);
                PurgeFailedQueue();
            }
            foreach (IQueueObject failedObj in failed)
            {
                QueueOperation(failedObj);
            }
        }

        public void PurgeFailedQueue()
        {
            lock (FailedDataObjectQueue)
            {
                FailedDataObjectQueue.Clear();
            }
        }

        private void CreateQueueWorkers()
        {
            QueueWorker = new Thread(ProcessQueue);
            QueueWorker.Name = "DALQueueWorker";
            // A background thread does not keep the process alive, so the loop ends with the
            // process even if Shutdown is never called.
            QueueWorker.IsBackground = true;
            QueueWorker.Start();
        }

        public void StopQueueWorkers()
        {
            if (QueueWorker.IsRunningAndAlive())
            {
                QueueWorker.Abort();
            }
        }

        /// <summary>
        /// Each pass either starts one item or blocks until signalled. A pass that only waited
        /// simply lets the next pass recheck both queues.
        /// </summary>
        private void ProcessQueue()
        {
            while (true)
            {
                ProcessSingleQueueItem();
            }
        }

        /// <summary>
        /// Takes at most one item per call and always prefers the high queue, so a steady flow of
        /// high-priority work keeps low-priority items waiting. When both queues are empty it
        /// blocks and then returns without taking anything; the next call picks up whatever woke
        /// it.
        /// </summary>
        public void ProcessSingleQueueItem()
        {
            IQueueObject obj = null;
            if (HighPriorityQueue.HasItems())
            {
                obj = HighPriorityQueue.Take();
            }
            else if (LowPriorityQueue.HasItems())
            {
                obj = LowPriorityQueue.Take();
            }
            else
            {
                QueueSuspending.Raise(this);
                QueueWaitHandle.WaitOne();
            }

            if (obj != null)
            {
                // The worker does not wait for the task, so several items can run at the same time
                // and finish in a different order from the one they were queued in.
                Task.Run(() => { HandleDataObject(obj); });
            }
        }

        /// <summary>
        /// Each handler below assumes the object's concrete class matches its ObjectType. An
        /// ObjectType with no case still raises both events but does nothing else.
        /// </summary>
        public void HandleDataObject(IQueueObject dataObj)
        {
            ObjectQueued.Raise(this, new ObjectQueueEventArgs(dataObj.ObjectType));
            switch (dataObj.ObjectType)
            {
                case ObjectTypes.AddDatasource: HandleAddDatasource(dataObj); break;
                case ObjectTypes.UpdateDatasource: HandleUpdateDatasource(dataObj); break;
                case ObjectTypes.RemoveDatasource: HandleRemoveDatasource(dataObj); break;
                case ObjectTypes.UpdateDatasourceStats: HandleUpdateDatasourceStats(dataObj); break;
                case ObjectTypes.AddNewActiveDatasource: HandleCreateNewActiveDatasource(dataObj); break;
                case ObjectTypes.AddConnectionString: HandleAddConnectionString(dataObj); break;
                case ObjectTypes.UpdateConnectionString: HandleUpdateConnectionString(dataObj); break;
                case ObjectTypes.RemoveConnectionString: HandleRemoveConnectionString(dataObj); break;
                case ObjectTypes.DesignateNewActiveDatasource: HandleDesignateNewActiveDatasource(dataObj); break;
                case ObjectTypes.DataOperation: HandleAddDataOperation(dataObj); break;
                case ObjectTypes.BulkDataOperation: HandleBulkAddDataOperation(dataObj); break;
                case ObjectTypes.Query: HandleQueryRequest(dataObj); break;
                case ObjectTypes.ComplexQuery: HandleComplexQueryRequest(dataObj); break;
                case ObjectTypes.PerformDataBackup: HandlePerformBackup(dataObj); break;
                case ObjectTypes.PerformExpiry: HandlePerformExpiry(dataObj); break;
                case ObjectTypes.PerformVacuum: HandlePerformVacuum(dataObj); break;
            }
            ObjectProcessed.Raise(this, new ObjectQueueEventArgs(dataObj.ObjectType));
        }

        private void HandleCreateNewActiveDatasource(IQueueObject createNewActive)
        {
            AddNewActiveDatasourceOperation op = (createNewActive as AddNewActiveDatasourceOperation);
            Warehouse.CreateActiveNewDatasource(op.Name, op.ConnectionString);
        }

        private void HandleQueryRequest(IQueueObject simpleQuery)
        {
            SimpleQueryOperation query = (simpleQuery as SimpleQueryOperation);
            // The simple query is compiled to SQL here, on the worker task, before the warehouse
            // runs it. Complex queries are passed on as they are.
            query.CompileToSQL();
            IQueryResult queryResult = Warehouse.PerformSimpleQuery(query);
            HandleQueryComplete(query, queryResult);
        }

        private void HandleComplexQueryRequest(IQueueObject complexQuery)
        {
            ComplexQueryOperation query = (complexQuery as ComplexQueryOperation);
            IQueryResult queryResult = Warehouse.PerformComplexQuery(query);
            HandleQueryComplete(query, queryResult);
        }

        private void HandleAddDatasource(IQueueObject addDatasource)
        {
            AddDatasourceOperation op = (addDatasource as AddDatasourceOperation);
            Warehouse.CreateNewDatasourceWithConnString(op.Name, op.ConnectionString);
        }

        private void HandleUpdateDatasource(IQueueObject updateDatasource)
        {
            UpdateDatasourceOperation op = (updateDatasource as UpdateDatasourceOperation);
            Warehouse.UpdateDatasource(op.Name, op.ConnectionString);
        }

        private void HandleRemoveDatasource(IQueueObject removeDatasource)
        {
            RemoveDatasourceOperation op = (removeDatasource as RemoveDatasourceOperation);
            Warehouse.RemoveDatasource(op.Name);
        }

        private void HandleDesignateNewActiveDatasource(IQueueObject designateActiveDatasource)
        {
            DesignateActiveDatasourceOperation op = (designateActiveDatasource as DesignateActiveDatasourceOperation);
            Warehouse.DesignateActiveDatasource(op.ActiveDatasource);
        }

        private void HandleAddConnectionString(IQueueObject addConnString)
        {
            AddConnectionStringOperation op = (addConnString as AddConnectionStringOperation);
            Warehouse.AddConnectionString(op.Name, op.ConnectionString, op.ProviderName);
        }

        private void HandleUpdateConnectionString(IQueueObject updateConnString)
        {
            UpdateConnectionStringOperation op = (updateConnString as UpdateConnectionStringOperation);
            Warehouse.UpdateConnectionString(op.Name, op.ConnectionString, op.ProviderName);
        }

        private void HandleRemoveConnectionString(IQueueObject removeConnString)
        {
            RemoveConnectionStringOperation op = (removeConnString as RemoveConnectionStringOperation);
            Warehouse.RemoveConnectionString(op.Name);
        }

        /// <summary>
        /// Success means a Completed status only. The completion event always reports one row and
        /// the non-bulk flag. The callback is invoked whether or not the operation succeeded, with
        /// the row id read from the operation.
        /// </summary>
        private void HandleAddDataOperation(IQueueObject dataOperation)
        {
            DataOperation op = (dataOperation as DataOperation);
            OperationResult result = Warehouse.PerformDataOperation(op);
            bool succeeded = (result.Result == OperationResultStaus.Completed);

            if (!succeeded)
            {
                HandleOperationError(op, result);
            }
            DataOperationComplete.Raise(this, new DataOperationEventArgs(op.Table, succeeded, false, 1, op.IsUpdate(), op.DatasourceID));
            if (op.DataOperationCallback != null)
            {
                op.DataOperationCallback.Invoke(new DataOperationResult(op.ReturnedRowId));
            }
        }

        /// <summary>
        /// Follows the same flow as a single data operation, but it reports the bulk flag and
        /// OperationCount, always passes false for the update flag, and has no callback.
        /// </summary>
        private void HandleBulkAddDataOperation(IQueueObject dataOperation)
        {
            BulkDataOperation op = (dataOperation as BulkDataOperation);
            OperationResult result = Warehouse.PerformBulkDataOperation(op);
            bool succeeded = (result.Result == OperationResultStaus.Completed);

            if (!succeeded)
            {
                HandleOperationError(op, result);
            }
            DataOperationComplete.Raise(this, new DataOperationEventArgs(op.Table, succeeded, true, op.OperationCount(), false, op.DatasourceID));
        }

        private void HandleUpdateDatasourceStats(IQueueObject updateStats)
        {
            UpdateDatasourceStatsOperation op = (updateStats as UpdateDatasourceStatsOperation);
            Warehouse.PerformUpdateDatasourceStats(op.Name);
        }

        /// <summary>
        /// The callback receives whatever the warehouse returned. Backups raise no failure event
        /// and are never requeued.
        /// </summary>
        private void HandlePerformBackup(IQueueObject backup)
        {
            PerformBackupOperation op = (backup as PerformBackupOperation);
            var opResult = Warehouse.PerformDataBackup(op);
            if (op.BackupCompleteCallback != null)
            {
                op.BackupCompleteCallback.Invoke(opResult);
            }
        }

        /// <summary>
        /// Always raises OperationFailed, but only results with ShouldRequeue set are stored for
        /// RetryFailed.
        /// </summary>
        private void HandleOperationError(IQueueObject operation, OperationResult result)
        {
            OperationFailed.Raise(this, new OperationFailedEventArgs(operation.ObjectType, result.Failure));
            if (result.ShouldRequeue)
            {
                lock (FailedDataObjectQueue)
                {
                    FailedDataObjectQueue.Add(operation);
                }
            }
        }

        /// <summary>
        /// The stats event is raised only when the query asks for it. The callback runs either way
        /// and receives the full result.
        /// </summary>
        private void HandleQueryComplete(IQuery query, IQueryResult result)
        {
            if (query.EnableStatReporting)
            {
                QueryComplete.Raise(this, new QueryCompleteEventArgs(query.Command, result.ExecutionTimeMS, result.RespondingDatasources.Length, result.Results.CountOrDefault()));
            }
            if (query.QueryCallback != null)
            {
                query.QueryCallback.Invoke(result);
            }
        }

        /// <summary>
        /// Virtual so that a subclass can change expiry handling. It uses a direct cast, so an
        /// object of another class throws instead of yielding null.
        /// </summary>
        public virtual void HandlePerformExpiry(IQueueObject expiryOperation)
        {
            PerformExpiryOperation op = (PerformExpiryOperation)expiryOperation;
            ExpiryResult result = Warehouse.PerformExpiry(op);
            if (op.ExpiryCompleteCallback != null)
            {
                op.ExpiryCompleteCallback.Invoke(result);
            }
        }

        /// <summary>
        /// Same pattern as expiry, returning the warehouse's vacuum result to the optional
        /// callback.
        /// </summary>
        public virtual void HandlePerformVacuum(IQueueObject vacuumOperation)
        {
            PerformVacuumOperation op = (PerformVacuumOperation)vacuumOperation;
            VacuumResult result = Warehouse.PerformVacuum(op);
            if (op.VacuumCompleteCallback != null)
            {
                op.VacuumCompleteCallback.Invoke(result);
            }
        }

        public virtual void HandleExpiryComplete(PerformExpiryOperation operation, ExpiryOpResult result)
        {
        }

        private void OnDatasourceSchemaResolved(object sender, DatasourceEventArgs e)
        {
            Console.WriteLine("Datasource {0} resolved schema", e.DatasourceName);
        }

        private void OnWarehousingReady(object sender, System.EventArgs e)
        {
            Console.WriteLine("Warehousing ready");
        }

        private void OnDatasourceBecameReady(object sender, DatasourceEventArgs e)
        {
            Console.WriteLine("Datasource {0} became ready", e.DatasourceName);
        }

        private void OnDatasourceValidationFailed(object sender, DatasourceValidationFailureEventArgs e)
        {
            Console.WriteLine("Datasource {0} failed validation {1}", e.DatasourceName, e.Failure.Message);
        }

        private void OnWarehouseConnectionError(object sender, DatasourceEventArgs e)
        {
            Console.WriteLine("Datasource {0} connection error", e.DatasourceName);
        }

        /// <summary>
        /// Each call adds a new anonymous wrapper to the warehouse's event, and that wrapper cannot
        /// be removed later. Calling this twice with the same callback makes it run twice per
        /// event.
        /// </summary>
        public void SubscribeToNewDatasourceEvent(Action callback)
        {
            DatasourceAdded += (object sender, System.EventArgs args) => { callback.Invoke(); };
        }

        public void SubscribeToDatasourceRemovedEvent(Action callback)
        {
            DatasourceRemoved += (object sender, System.EventArgs args) => { callback.Invoke(); };
        }

        public void SubscribeToDatasourceBecomeActiveEvent(Action callback)
        {
            DatasourceBecameActive += (object sender, System.EventArgs args) => { callback.Invoke(); };
        }
    }
}
