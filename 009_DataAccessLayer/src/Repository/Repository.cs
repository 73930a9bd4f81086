namespace DataAccessLayer.Repository {
    using DataAccessLayer.Connection.Abstraction;
    using DataAccessLayer.Models.QueueObjects.QueryOperations;
    using DataAccessLayer.Queries.CommandBuilder.Fields;
    using Dapper;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Reflection;

    /// <summary>
    /// A base class for a SQL repository
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public abstract class Repository<T> : SQLRepository where T : IRepositoryItem {

        /// <summary>
        /// Repository table name
        /// </summary>
        private readonly string tableName;

        /// <summary>
        /// Connection factory method for interchangeable database providers
        /// </summary>
        /// <returns></returns>
        public abstract IDbConnection Connection();

        /// <summary>
        /// Base constructor
        /// </summary>
        /// <param name="tableName"></param>
        public Repository( string tableName ) {
            this.tableName = tableName;
        }

        /// <summary>
        /// Default Mapper
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        protected virtual object Mapping( T item ) {
            return item;
        }

        /// <summary>
        /// Adds a record to the table
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public virtual int Add( T item ) {
            using ( IDbConnection conn = Connection() ) {
                int count = 0;
                object paramObject = Mapping( item );
                conn.Open();
                ExecuteNonQuery( conn, $"INSERT INTO {tableName} ({GetFieldNamesFromItem( paramObject )}) VALUES ({GetBindingParameterNamesFromItemInsert( paramObject )})", out count, paramObject );
                return count;
            }
        }

        /// <summary>
        /// Updates a record in the table
        /// </summary>
        /// <param name="item"></param>
        public virtual void Update( T item ) {
            using ( IDbConnection conn = Connection() ) {
                int count = 0;
                object paramObject = Mapping( item );
                conn.Open();
                ExecuteNonQuery( conn, $"UPDATE {tableName} SET {GetBindingParameterNamesFromItemUpdate( paramObject )} WHERE ID=@ID", out count, paramObject );
            }
        }

        /// <summary>
        /// Removes a record from the table
        /// </summary>
        /// <param name="item"></param>
        public virtual void Remove( T item ) {
            using ( IDbConnection conn = Connection() ) {
                int count = 0;
                conn.Open();
                ExecuteNonQuery( conn, $"DELETE FROM {tableName} WHERE ID=@ID", out count, new { ID = item.ID } );
            }
        }

        /// <summary>
        /// Returns a with the given ID or null
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public virtual T FindByID( int id ) {
            T item = default( T );
            using ( IDbConnection conn = Connection() ) {
                conn.Open();
                item = ExecuteQuery<T>( conn, $"SELECT * FROM {tableName} WHERE ID=@ID", new { ID = id } ).FirstOrDefault();
            }
            return item;
        }

        /// <summary>
        /// Returns a filtered list
        /// </summary>
        /// <param name="query"></param>
        /// <returns></returns>
        public virtual IEnumerable<T> Find( SimpleQueryOperation query ) {
            query.Table = tableName;
            query.Fields.AddField( "*", FieldModifier.None );
            query.CompileToSQL();

            IEnumerable<T> items = null;
            using ( IDbConnection conn = Connection() ) {
                conn.Open();
                items = ExecuteQuery<T>( conn, query.Command, query.Params );
            }

            return items;
        }

        /// <summary>
        /// Returns all items in the table
        /// </summary>
        /// <returns></returns>
        public virtual IEnumerable<T> FindAll() {
            IEnumerable<T> items = null;
            using ( IDbConnection conn = Connection() ) {
                conn.Open();
                items = base.ExecuteQuery<T>( conn, $"SELECT * FROM {tableName}", null );
            }
            return items;
        }

        /// <summary>
        /// Uses reflection to get a comma seperated list of propertynames
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        private string GetFieldNamesFromItem( object item ) {
            List<string> propertyNames = new List<string>();
            foreach ( PropertyInfo property in item.GetType().GetProperties() ) {
                if ( property.Name == "ID" )
                    continue;
                propertyNames.Add( property.Name );
            }
            return String.Join( ", ", propertyNames.ToArray() );
        }

        /// <summary>
        /// Uses reflection to get a comma seperated list of query fields
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        private string GetBindingParameterNamesFromItemInsert( object item ) {
            List<string> bindingParameterNames = new List<string>();
            foreach ( PropertyInfo property in item.GetType().GetProperties() ) {
                if ( property.Name == "ID" )
                    continue;
                bindingParameterNames.Add( $"@{property.Name}" );
            }
            return String.Join( ", ", bindingParameterNames.ToArray() );
        }

        /// <summary>
        /// Uses reflection to obtain update parameter list
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        private string GetBindingParameterNamesFromItemUpdate( object item ) {
            List<string> bindingParameterNames = new List<string>();
            foreach ( PropertyInfo property in item.GetType().GetProperties() ) {
                if ( property.Name == "ID" )
                    continue;
                bindingParameterNames.Add( $"{property.Name} = @{property.Name}" );
            }
            return String.Join( ", ", bindingParameterNames.ToArray() );
        }

    }
}
