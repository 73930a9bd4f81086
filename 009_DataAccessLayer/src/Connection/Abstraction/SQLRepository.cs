using Dapper;
using DataAccessLayer.Exceptions.Connection;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Reflection;

namespace DataAccessLayer.Connection.Abstraction
{
    /// <summary>
    /// Runs SQL against an open connection through Dapper; provider failures surface as DataAccessException
    /// </summary>
    public class SQLRepository
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Command timeout in seconds
        /// </summary>
        public int Timeout { get; set; } = 60;

        public IEnumerable<T> ExecuteQuery<T>(IDbConnection conn, string query, object param = null)
        {
            return Run(() => conn.Query<T>(query, param, commandTimeout: Timeout).ToList());
        }

        public IEnumerable<TReturn> ExecuteQuery<TFirst, TSecond, TReturn>(IDbConnection conn, string query, Func<TFirst, TSecond, TReturn> map, object param = null)
        {
            return Run(() => conn.Query(query, map, param, commandTimeout: Timeout).ToList());
        }

        /// <summary>
        /// Binds the rows to bindingType, or to dynamic rows when no binding type is given
        /// </summary>
        public IEnumerable<object> ExecuteQuery(IDbConnection conn, Type bindingType, string query, object param)
        {
            if (bindingType == null)
            {
                return Run(() => conn.Query(query, param, commandTimeout: Timeout).Cast<object>().ToList());
            }
            return Run(() => conn.Query(bindingType, query, param, commandTimeout: Timeout).ToList());
        }

        public T ExecuteScalar<T>(IDbConnection conn, string query, object param = null)
        {
            return Run(() => conn.ExecuteScalar<T>(query, param, commandTimeout: Timeout));
        }

        public bool ExecuteNonQuery(IDbConnection conn, string query, out int rowId, object param = null)
        {
            return ExecuteNonQuery(conn, null, query, out rowId, param);
        }

        public bool ExecuteNonQuery(IDbConnection conn, IDbTransaction trans, string query, object param)
        {
            return ExecuteNonQuery(conn, trans, query, out _, param);
        }

        /// <summary>
        /// Executes a statement; rowId receives the new row's id after an INSERT, otherwise the affected row count
        /// </summary>
        public bool ExecuteNonQuery(IDbConnection conn, IDbTransaction trans, string query, out int rowId, object param = null)
        {
            rowId = Run(() =>
            {
                int affected = conn.Execute(query, param, trans, Timeout);
                if (affected > 0 && query.TrimStart().StartsWith("INSERT", StringComparison.OrdinalIgnoreCase))
                {
                    var sqlite = conn as SQLiteConnection;
                    return sqlite != null ? (int)sqlite.LastInsertRowId : conn.ExecuteScalar<int>("SELECT CAST(@@IDENTITY AS INT)", null, trans, Timeout);
                }
                return affected;
            });
            return true;
        }

        /// <summary>
        /// Begins a transaction, null if the connection cannot start one
        /// </summary>
        public IDbTransaction StartTrans(IDbConnection conn)
        {
            try
            {
                return conn.BeginTransaction();
            }
            catch (Exception ex)
            {
                Log.Error("Transaction could not be started: " + ex);
                return null;
            }
        }

        public bool ExecuteDDLOperation(IDbConnection conn, IDbTransaction trans, string sql)
        {
            try
            {
                conn.Execute(sql, null, trans, Timeout);
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("DDL operation failed: " + sql + " " + ex);
                return false;
            }
        }

        public bool ExecuteStoredProcedure(IDbConnection conn, string procedure, object param)
        {
            try
            {
                conn.Execute(procedure, param, null, Timeout, CommandType.StoredProcedure);
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("Stored procedure failed: " + procedure + " " + ex);
                return false;
            }
        }

        private static T Run<T>(Func<T> action)
        {
            try
            {
                return action();
            }
            catch (DataAccessException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new DataAccessException(ex);
            }
        }
    }
}
