using System;

namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    /// <summary>
    /// Represents a operation across the database that performs a "complex" operation. This is akin to memory to disk
    /// operations under windows, where memory is held by the data source, but the operation is performed by the calling layer.
    /// </summary>
    public class ComplexQueryOperation : IQuery, IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.ComplexQuery; }
        }

        public string Command { get; set; }

        public object Params { get; set; }

        /// <summary>
        /// this is the first level of filtering - anything specified here will preempt ANY other querying
        /// and will immediately cause the data access layer to ONLY target the specified datasource id's
        /// </summary>
        public int[] Datasources { get; set; }

        public DateTime Start { get; set; }

        public DateTime End { get; set; }

        public Type BindingType { get; set; }

        public bool EnableStatReporting { get; set; }

        public int Limit { get; set; }

        public ResultCallbackDelegate QueryCallback { get; set; }

        public ComplexQueryOperation(string complexOperation)
        {
            Command = complexOperation;
            Datasources = new int[0];
        }

        public ComplexQueryOperation()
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
