using DataAccessLayer.Analysis.DTO;
using DataAccessLayer.Analysis.Events;
using DataAccessLayer.EventArgs;
using DataAccessLayer.Models.QueueObjects;
using System;
using System.Collections.Concurrent;

using System.Collections.Generic;
using System.Linq;

namespace DataAccessLayer.Analysis
{
    /// <summary>
    /// Creates a watcher object that watches into the underlying DataLayer allowing you to view statistical data and total calls to the database without interrupting operation
    /// </summary>
    public class Watcher
    {
        private bool isEnabled;

        public bool IsEnabled
        {
            get { return isEnabled; }
            set
            {
                isEnabled = value;
                SubscribeToEvents();

                //If disabled, empty buffer
                EmptyBuffer();
            }
        }

        private readonly AccessLayer layer;
        private BlockingCollection<EventBase> events;

        /// <summary>
        /// Creates a watcher object for the given database
        /// </summary>
        public Watcher(ref AccessLayer layerToWatch)
        {
            layer = layerToWatch;
            events = new BlockingCollection<EventBase>();
        }

        /// <summary>
        /// Fetch min and max Event Timestamps
        /// </summary>
        public DateRange FetchFirstAndLastEventTimestamps()
        {
            //Enumerate through current data set, fetch out date times
            var dates = events.Select(x => x.TimeStamp);

            if (dates.Count() == 0)
            {
                return new DateRange();
            }

            //Return object representing date range
            return new DateRange { Start = dates.Min(), End = dates.Max() };
        }

        /// <summary>
        /// Count of types of events
        /// </summary>
        public IEnumerable<EventSummary> FetchTotals()
        {
            //Group by events by type, this gets counts / types grouped together
            return events.GroupBy(x => x.Event).Select(group => new EventSummary { Count = group.Count(), EventType = group.Key });
        }

        /// <summary>
        /// Fetch events by their Type
        /// </summary>
        public IEnumerable<T> FetchRecords<T>() where T : EventBase
        {
            //Grab records that match the type specified
            return events.OfType<T>();
        }

        /// <summary>
        /// Fetch a range of events by their Datetime(s) and also by their Type
        /// </summary>
        /// <param name="startFrom">Start date / time</param>
        /// <param name="endAt">End date / time</param>
        public IEnumerable<T> FetchRecords<T>(DateTime startFrom, DateTime endAt) where T : EventBase
        {
            return FetchRecords<T>().Where(x => x.TimeStamp >= startFrom && x.TimeStamp <= endAt);
        }

        private void SubscribeToEvents()
        {
            if (isEnabled)
            {
                //Be sure
                layer.ObjectQueued += OnNewObjectQueued;
                layer.OperationFailed += OnOperationFailure;
                layer.QueueSuspending += OnQueueSuspended;
                layer.DataManagerConnectionError += OnConnectionError;
                layer.QueryComplete += OnQueryCompleted;
                layer.DataOperationComplete += OnDataOperationCompleted;
            }
            else
            {
                //Be sure
                layer.ObjectQueued -= OnNewObjectQueued;
                layer.OperationFailed -= OnOperationFailure;
                layer.QueueSuspending -= OnQueueSuspended;
                layer.DataManagerConnectionError -= OnConnectionError;
                layer.QueryComplete -= OnQueryCompleted;
                layer.DataOperationComplete -= OnDataOperationCompleted;
            }
        }

        private void EmptyBuffer()
        {
            if (!isEnabled)
            {
                //Empty
                events = new BlockingCollection<EventBase>();
            }
        }

        //Internal

        private void AddEvent(EventBase ev)
        {
            events.Add(ev);
        }

        //Event Subscription

        private void OnNewObjectQueued(object sender, ObjectQueueEventArgs obj)
        {
            AddEvent(new NewOperationEvent(obj.ObjectType));
        }

        private void OnOperationFailure(object sender, OperationFailedEventArgs operation)
        {
            AddEvent(new OperationFailedEvent(operation.OperationType, operation.Failure));
        }

        private void OnQueueSuspended(object sender, System.EventArgs e)
        {
            AddEvent(new QueueSuspendedEvent());
        }

        private void OnConnectionError(object sender, DatasourceEventArgs datasource)
        {
            AddEvent(new ConnectionFailedEvent(datasource.DatasourceName));
        }

        private void OnQueryCompleted(object sender, QueryCompleteEventArgs results)
        {
            AddEvent(new QueryEvent(results.SQLCommand, results.OverallExecutionTime, results.NumberOfRespondingDatasources, results.RowCount));
        }

        private void OnDataOperationCompleted(object sender, DataOperationEventArgs data)
        {
            AddEvent(new DataOperationEvent(data.Table, data.IsSuccess, data.IsBulkOperation, data.OperationCount, data.IsUpdateOperation, data.DatasourceID));
        }
    }
}
