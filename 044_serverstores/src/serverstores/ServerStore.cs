using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using stores;
using utils;

namespace serverstores
{
    public class ServerStore<T>
    {

        /// <summary>
        /// Main Construtor.
        /// </summary>

        public ServerStore()
        {
            Log.LogMessage("Exam.serverstore", LogLevel.INFO, "new ServerStore<{0}> reset map ready for loading", typeof(T));
            resetMap();
        }


        #region Internal Methods

        internal void resetMap()
        {
            storeMap.Clear();
        }

        private Dictionary<uint, T> getStoreMap()
        {
            return storeMap;
        }

        /// <summary>
        /// method to increment next id and return current value
        /// </summary>
        /// <returns></returns>
        private uint incrementNextID()
        {
            NextID++;

            // skip maxValue as signifies null or not new and unique reference
            if (NextID == uint.MaxValue)
                NextID++;

            return NextID - 1;
        }

        /// <summary>
        /// method to add a new item to end of store
        /// pram: new item
        /// return: new id
        /// </summary>
        /// <param name="item"></param>
        internal uint addItem(T item)
        {
            if (item == null)
            {
                return uint.MaxValue;
            }

            uint id = incrementNextID();
            storeMap.Add(id, item);

            return id;
        }

        /// <summary>
        /// method to update an existing item
        /// pram: item to update, with reference to it's old position
        /// </summary>
        /// <param name="index"></param>
        /// <param name="updatedItem"></param>
        internal void updateItem(uint index, T updatedItem)
        {
            if (storeMap.ContainsKey(index))
            {
                storeMap.Remove(index);
            }
            storeMap.Add(index, updatedItem);
        }

        /// <summary>
        /// M/E to return a item of the store by it's id
        /// if the id is not in the store then the default value is returned
        /// </summary>
        /// <param name="iID"></param>
        /// <returns></returns>
        internal T getByID(uint iID)
        {
            if (iID == uint.MaxValue)
            {
                return default(T);
            }

            if (storeMap.ContainsKey(iID))
            {
                return storeMap[iID];
            }
            return default(T);
        }

        /// <summary>
        /// Gets all keys from this store.
        /// </summary>
        /// <returns></returns>
        internal uint[] GetKeys()
        {
            uint[] keys = new uint[storeMap.Keys.Count];
            storeMap.Keys.CopyTo(keys, 0);
            return keys;
        }

        internal void removeItem(uint key)
        {
            if (storeMap.ContainsKey(key))
            {
                storeMap.Remove(key);
            }
        }

        #endregion

        internal uint NextID;
        private Dictionary<uint, T> storeMap = new Dictionary<uint, T>();

    }

}
