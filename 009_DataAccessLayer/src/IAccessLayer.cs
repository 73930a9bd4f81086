using System;

namespace DataAccessLayer
{
    public interface IAccessLayer
    {
        /// <summary>
        /// Registers a callback run when a new datasource is added
        /// </summary>
        void SubscribeToNewDatasourceEvent(Action callback);

        /// <summary>
        /// Registers a callback run when a datasource is removed
        /// </summary>
        void SubscribeToDatasourceRemovedEvent(Action callback);

        /// <summary>
        /// Registers a callback run when a datasource becomes active
        /// </summary>
        void SubscribeToDatasourceBecomeActiveEvent(Action callback);
    }
}
