/*
 * Keeps items of one type in a dictionary keyed by uint ID; UInt32.MaxValue always reads back as
 * default(T).
 */
using System;
using System.Collections.Generic;
using utils;

namespace clientstores
{
	public class ClientStore<T>
	{
		private Dictionary<uint, T> storeMap = new Dictionary<uint, T>();
		private Dictionary<uint, T> getStoreMap()
		{
			return storeMap;
		}

		internal ClientStore()
		{
			resetMap();
		}
		
		//reset of the internal storeMap collection.
		internal void resetMap()
		{
			storeMap.Clear();
			Log.LogMessage(ExamLogEntities.LogEntity_client_Store, LogLevel.ALWAYS, "ClientStore::clear");
		}

		internal T getByID(uint iID)
		{
			if (iID == UInt32.MaxValue) return default(T);
			if (storeMap.ContainsKey(iID)) return storeMap[iID];
			return default(T);
		}

		internal void updateItem(uint index, T updatedItem)
		{
			if (storeMap.ContainsKey(index))
			{
				storeMap.Remove(index);
			}
			storeMap.Add(index, updatedItem);
		}

		/// <summary>
		/// Returns one past the highest key, or 0 when empty; for keys {2, 7} it gives 8.
		/// </summary>
		internal uint getNextID()
		{
			uint highest = 0;

			foreach (uint key in storeMap.Keys)
			{
				if (highest <= key) { highest = key + 1; }
			}
			return highest;
		}

		internal uint[] GetKeys()
		{
			List<uint> keys = new List<uint>();

			foreach (uint key in storeMap.Keys)
			{
				keys.Add(key);
			}

			return keys.ToArray();
		}

		/// <summary>
		/// Adds only missing keys, each with default(T), so existing items stay and getByID on a
		/// new key gives default until updateItem sets it.
		/// </summary>
		internal void ensureKeys(List<uint> keys)
		{
			foreach (uint key in keys)
			{
				if (!storeMap.ContainsKey(key))
				{
					storeMap.Add(key, default(T));
				}
			}
		}

		internal void removeItem(uint key)
		{
			if (storeMap.ContainsKey(key))
			{ 
				storeMap.Remove(key);
			}
		}
	}
}
