/*
 * Disposable wrapper exposing an IDbConnection and an Execute method that takes a result-producing
 * function.
 */
using System;
using System.Data;

namespace Data.Dapper
{
    public interface IDapperContext : IDisposable
    {
        IDbConnection Connection { get; }

        T Execute<T>(Func<T> query);
    }
}
