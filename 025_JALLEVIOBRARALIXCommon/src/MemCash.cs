/*
 * Keeps a process-wide, two-level in-memory store: a named table is created on first use, and
 * inside it values are held by key, with a write replacing an existing value. The private
 * dictionary has no removal, so entries last for the life of the process. Fetch returns false and
 * a null value when either the name or the key is missing.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common
{
	public class MemCash
	{
		public static void Cash(string cashName, object cashKey, object value)
		{
			Hashtable hash;
			if (cashLibrary.ContainsKey(cashName))
			{
				hash = cashLibrary[cashName];
			}
			else
			{
				hash = new Hashtable();
				cashLibrary.Add(cashName, hash);
			}

			if (hash.Contains(cashKey))
			{
				hash[cashKey] = value;
			}
			else
			{
				hash.Add(cashKey, value);
			}
		}

		public static bool Fetch(string cashName, object cashKey, out object value)
		{
			if (cashLibrary.ContainsKey(cashName))
			{
				Hashtable hash = cashLibrary[cashName];
				if (hash.ContainsKey(cashKey))
				{
					value = hash[cashKey];
					return true;
				}
			}

			value = null;
			return false;
		}

		public static bool Contains(string cashName, object cashKey)
		{
			if (cashLibrary.ContainsKey(cashName))
			{
				Hashtable hash = cashLibrary[cashName];
				return hash.ContainsKey(cashKey);
			}
			return false;
		}

		public static bool ContainsCash(string cashName)
		{
			return cashLibrary.ContainsKey(cashName);
		}

		private static IDictionary<string, Hashtable> cashLibrary = new Dictionary<string, Hashtable>();
	}
}
