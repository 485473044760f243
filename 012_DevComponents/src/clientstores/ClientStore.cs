/*
 * Wraps a Dictionary keyed by uint as a simple ID store. Missing keys and UInt32.MaxValue read
 * back as default(T) instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Security.Principal;

using examdata;
using examdata.client.examProperties;
using utils;
using stores;

namespace clientstores
{
    public class ClientStore<T> 
    {
        private Dictionary<UInt32,T> getStoreMap() { return storeMap;}
        private Dictionary<uint, T> storeMap = new Dictionary<uint, T>();

        internal ClientStore()
        {
            resetMap();
        }


        internal void resetMap()
        {
            
            storeMap.Clear();
            Log.LogMessage("Exam.client.store", LogLevel.Verbose, "ClientStore::clear");
        }

        internal T getByID(uint iID)
        {

            if (iID == UInt32.MaxValue)
            {
                return default(T);
            }


            if (storeMap.ContainsKey(iID))
                return storeMap[iID];
            else
                return default(T);
        }

        


        /// <summary>
        /// Works as insert-or-overwrite; removing first avoids the duplicate-key exception that
        /// Dictionary.Add raises.
        /// </summary>
        internal void updateItem(UInt32 index, T updatedItem)
        {
            if(storeMap.ContainsKey(index))
                storeMap.Remove(index);

            storeMap.Add(index, updatedItem);
        }


        /// <summary>
        /// Returns one above the highest key, or 0 when empty. Gaps are not reused: keys {0, 5}
        /// give 6.
        /// </summary>
        internal UInt32 getNextID()
        {

            UInt32 maxid = 0;
            foreach (UInt32 key in storeMap.Keys)
            {
                if (maxid <= key)
                    maxid = key + 1;
            }

            return maxid;
        }


        internal uint[] GetKeys()
        {
            List<uint> allkeys = new List<uint>();

            foreach (uint key in storeMap.Keys)
            {
                allkeys.Add(key);
            }

            return allkeys.ToArray();
        }

        /// <summary>
        /// Adds default(T) placeholders only for absent keys and leaves stored items alone. getByID
        /// returns default for these keys until a real item is stored.
        /// </summary>
        internal void ensureKeys(List<UInt32> keys)
        {
            foreach (uint key in keys)
            {
                if (!storeMap.ContainsKey(key))
                    storeMap.Add(key,default(T));
            }
        }

        internal void removeItem(uint key)
        {
            if (storeMap.ContainsKey(key))
                storeMap.Remove(key);
        }
    }
}
