namespace clientstores
{
    using System.Collections.Generic;
    using utils;

    public class ClientStore<T>
    {
        private Dictionary<uint, T> getStoreMap() { return storeMap; }

        private Dictionary<uint, T> storeMap = new Dictionary<uint, T>();

        internal ClientStore()
        {
            resetMap();
        }

        internal void resetMap()
        {
            this.storeMap.Clear();
            Log.LogMessage("Exam.client.store", LogLevel.l_debug, "ClientStore::clear");
        }

        internal T getByID(uint iID)
        {
            if (iID == uint.MaxValue)
            {
                return default(T);
            }
            if (this.storeMap.ContainsKey(iID))
                return this.storeMap[iID];
            else
                return default(T);
        }

        internal void updateItem(uint index, T updatedItem)
        {
            if (this.storeMap.ContainsKey(index))
                this.storeMap.Remove(index);
            this.storeMap.Add(index, updatedItem);
        }

        internal uint getNextID()
        {
            uint iRet = 0;
            foreach (uint ui in this.storeMap.Keys)
            {
                if (iRet <= ui)
                {
                    iRet = ui+1;
                }
            }
            return iRet;
        }



        internal uint[] GetKeys()
        {
            List<uint> ilist = new List<uint> ();
            foreach (uint iID in this.storeMap.Keys)
            {
                ilist.Add (iID);
            }
            return ilist.ToArray ();
        }

        internal void ensureKeys(List<uint> keys)
        {
            // on the server side, the server must send back a list of known keys that exist
            // on the server side. - any keys not in this list will be faked to mean
            // that there is an item in the store because we are using a lazy loading dictionary
            // for storeMap - at least including it here makes sure the client thinks they are there
            // until they ask for the item - then we go get it.
            foreach (uint id in keys)
            {
                if (!this.storeMap.ContainsKey(id))
                {
                    this.storeMap.Add(id, default(T));
                }
            }
        }

        internal void removeItem(uint key)
        {
            if (this.storeMap.ContainsKey(key))
            {
                this.storeMap.Remove(key);
            }
        }
    }
}
