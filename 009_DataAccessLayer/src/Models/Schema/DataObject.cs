namespace DataAccessLayer.Models.Schema {
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Object holding data in key/value pairs
    /// </summary>
    public class DataObject {

        /// <summary>
        /// Dictionary of pairs
        /// </summary>
        public Dictionary<string, object> DataPairs { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public DataObject() {
            DataPairs = new Dictionary<string, object>();
        }

        /// <summary>
        /// Adds a key/value pair to the object
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public void AddPair( string key, object value ) {
            DataPairs.Add( key, value );
        }

        /// <summary>
        /// Returns a value based on a key, null if not found
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public object Value( string key ) {
            object value;
            if ( DataPairs.TryGetValue( key, out value ) ) {
                return value;
            }
            return null;
        }

        /// <summary>
        /// Returns a value based on a key cast to the given generic type, default value if not found
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public T Value<T>( string key ) {
            object value;
            if ( DataPairs.TryGetValue( key, out value ) ) {
                return (T)Convert.ChangeType( value, typeof( T ) );
            }
            return default( T );
        }

        /// <summary>
        /// Returns true if the provided key is present
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public bool ContainsKey( string key ) {
            return DataPairs.ContainsKey( key );
        }
    }
}
