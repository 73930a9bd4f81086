/*
 * A database that runs IQuery objects, with an Id and a settable LastModified time.
 */
using System;

namespace Data
{
    public interface IDatabase
    {
        T Query<T>(IQuery<T> query);
        long Id { get; }
        DateTime LastModified { get; set; }
    }
}
