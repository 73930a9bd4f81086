using System;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Represents a simple SQL query that gets passed directly down into SQLite and executed.
    /// </summary>
    public class RawQueryOperation : IQuery, IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.Query; }
        }

        public string Command { get; set; }

        public object Params { get; set; }

        public int[] Datasources { get; set; }

        public DateTime Start { get; set; }

        public DateTime End { get; set; }

        public Type BindingType { get; set; }

        public bool EnableStatReporting { get; set; }

        public ResultCallbackDelegate QueryCallback { get; set; }

        public int Limit { get; set; }

        public RawQueryOperation()
        {
            Datasources = new int[0];
        }

        /// <summary>
        /// Dictates if a query should respect the selected datasource override logic.
        /// </summary>
        public bool UseDynamicDatasources()
        {
            return Datasources.Length == 0;
        }
    }
}
