/*
 * Collects changes in memory and later writes them to the security log in one batch. Entries are
 * grouped by object name, then by a key made from object ID and action type; each entry maps
 * action names to sets of sub-keys. A second dictionary holds the last time each entry was
 * touched. An update to an object added in the same batch is dropped, and a delete of such an
 * object cancels the add, so no entry remains. SaveMemLog turns everything into SecLog rows, saves
 * them and clears both dictionaries; all of this state is static and shared by every caller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for LogSystem.
	/// </summary>
	public class LogSystem
	{
		private static SecLogData secLogData = new SecLogData();
		/// <summary>
		/// Object name, then GetKey(objectID, action type), then action name, then a Hashtable
		/// whose keys are the sub-keys; only those keys reach the written text.
		/// </summary>
		private static IDictionary<string, IDictionary<string, Hashtable>> logMemTable = new Dictionary<string, IDictionary<string, Hashtable>>();
		/// <summary>
		/// Keyed by GetKey(objectName, inner key); memLogToTable needs a time for every inner
		/// entry.
		/// </summary>
		private static IDictionary<string, DateTime> logUpdateTimes = new Dictionary<string, DateTime>();

		/// <summary>
		/// All three tables share object ID "0" and action type Changed, so they merge into one
		/// entry under the action names Added, Updated and Deleted; a null or empty table adds
		/// nothing.
		/// </summary>
		public static void AddAsChangesToMemLog(string objectName, Hashtable addedRows, Hashtable updatedRows, Hashtable deletedRows)
		{
			if (addedRows != null && addedRows.Count > 0) 
			{
				LogSystem.AddToMemLog(objectName, 0, LogActionType.Changed, LogActionType.Added.ToString(), addedRows);
			}
			if (updatedRows != null && updatedRows.Count > 0) 
			{
				LogSystem.AddToMemLog(objectName, 0, LogActionType.Changed, LogActionType.Updated.ToString(), updatedRows);
			}
			if (deletedRows != null && deletedRows.Count > 0) 
			{
				LogSystem.AddToMemLog(objectName, 0, LogActionType.Changed, LogActionType.Deleted.ToString(), deletedRows);
			}
		}

		public static void AddToMemLog(string objectName, LogActionType actionType)
		{
			AddToMemLog(objectName, 0, actionType, null, null);
		}

		public static void AddToMemLog(string objectName, object objectID, LogActionType actionType)
		{
			AddToMemLog(objectName, objectID.ToString(), actionType, null, null);
		}

		public static void AddToMemLog(string objectName, LogActionType actionType, string actionName, object actionSubKeyValue)
		{
			AddToMemLog(objectName, 0, actionType, actionName, actionSubKeyValue);
		}

		public static void AddToMemLog(string objectName, LogActionType actionType, string actionName, IDictionary actionSubKeys)
		{
			AddToMemLog(objectName, 0, actionType, actionName, actionSubKeys);
		}

		/// <summary>
		/// Wraps one sub-key in a one-entry Hashtable; Hashtable.Add throws on a null key, so the
		/// value must not be null.
		/// </summary>
		public static void AddToMemLog(string objectName, object objectID, LogActionType actionType, string actionName, object actionSubKeyValue)
		{
			Hashtable actionSubKeys = new Hashtable();
			actionSubKeys.Add(actionSubKeyValue, null);
			AddToMemLog(objectName, objectID.ToString(), actionType, actionName, actionSubKeys);
		}

		public static void AddToMemLog(string objectName, object objectID, LogActionType actionType, string actionName, IDictionary actionSubKeys)
		{
			AddToMemLog(objectName, objectID.ToString(), actionType, actionName, actionSubKeys);
		}

		public static void AddToMemLog(string objectName, string objectID, LogActionType actionType, string actionName, IDictionary actionSubKeys)
		{
			// We must check if Login is on! There is no sense
			// adding to the log if login is off.
			if (Configuration.DoLogin)
			{
				IDictionary<string, Hashtable> objectIDAndActions;
				if (logMemTable.ContainsKey(objectName)) 
				{
					objectIDAndActions = logMemTable[objectName];
				}
				else 
				{
					objectIDAndActions = new Dictionary<string, Hashtable>();
					logMemTable.Add(objectName, objectIDAndActions);
				}
				Hashtable actions;
				string objectIDAndActionKey =  CommonFunctions.GetKey(objectID, (int)actionType);
				
				string key = CommonFunctions.GetKey(objectName, objectIDAndActionKey);
				// The time is refreshed on every call, even when the call returns early below.
				if (!logUpdateTimes.ContainsKey(key))
				{
					logUpdateTimes.Add(key, DateTime.Now);
				}
				else
				{
					logUpdateTimes[key] = DateTime.Now;
				}

				if (actionType == LogActionType.Updated)
				{
					// An update to an object already recorded as added is dropped, because the add
					// entry covers it.
					string addKey = CommonFunctions.GetKey(objectID, (int)LogActionType.Added);
					if (objectIDAndActions.ContainsKey(addKey))
					{
						// Nothing to write
						return;
					}
				} 
				else if (actionType == LogActionType.Deleted) 
				{
					// Deleting an object added in this batch removes the add and records nothing.
					string addKey = CommonFunctions.GetKey(objectID, (int)LogActionType.Added);
					if (objectIDAndActions.ContainsKey(addKey))
					{
						// The add operation is deleted, nothing else to do
						objectIDAndActions.Remove(addKey);
						return;
					}

					// A pending update is replaced by the delete that is recorded next.
					string updateKey = CommonFunctions.GetKey(objectID, (int)LogActionType.Updated);
					if (objectIDAndActions.ContainsKey(updateKey))
					{
						// Delete the update action only
						objectIDAndActions.Remove(updateKey);
					}
				} 
			

				if (objectIDAndActions.ContainsKey(objectIDAndActionKey))
				{
					actions = (Hashtable)objectIDAndActions[objectIDAndActionKey];
				}
				else
				{
					actions = new Hashtable();
					objectIDAndActions.Add(objectIDAndActionKey, actions);
				}

				// With no action name only the empty entry is kept, and it is written with empty
				// action text.
				if (actionName != null)
				{
					Hashtable actionSubKeyTable;
					if (actions.ContainsKey(actionName))
					{
						actionSubKeyTable = (Hashtable)actions[actionName];
					}
					else
					{
						actionSubKeyTable = new Hashtable();
						actions.Add(actionName, actionSubKeyTable);
					}
					if (actionSubKeys != null)
					{
						IDictionaryEnumerator actionSubKeyEnumerator = actionSubKeys.GetEnumerator();
						while (actionSubKeyEnumerator.MoveNext())
						{
							// A sub-key that is already present keeps its first value.
							if (!actionSubKeyTable.Contains(actionSubKeyEnumerator.Key))
							{
								actionSubKeyTable.Add(actionSubKeyEnumerator.Key, actionSubKeyEnumerator.Value);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// If UpdateSecLog throws, the clears are skipped and the entries stay pending for a later
		/// call.
		/// </summary>
		public static void SaveMemLog()
		{
			if (logMemTable != null && logMemTable.Count > 0) 
			{
				SecLog log = memLogToTable();
				secLogData.UpdateSecLog(log);
				logMemTable.Clear();
				logUpdateTimes.Clear();
			}
		}

		/// <summary>
		/// Builds one row per entry; for example, added keys 5 and 7 and deleted key 3 give "added:
		/// 5,7; deleted: 3", in Hashtable order.
		/// </summary>
		private static SecLog memLogToTable()
		{
			SecLog res = new SecLog();
			IEnumerator<KeyValuePair<string, IDictionary<string, Hashtable>>> objectNameEnumerator = logMemTable.GetEnumerator();
			while (objectNameEnumerator.MoveNext())
			{
				string objectName = objectNameEnumerator.Current.Key;
				IDictionary<string, Hashtable> objectIDAndActions = objectNameEnumerator.Current.Value;
				IEnumerator<KeyValuePair<string, Hashtable>> objectIDAndActionEnumerator = objectIDAndActions.GetEnumerator();
				while (objectIDAndActionEnumerator.MoveNext())
				{
					// Key is "objectID, actionType"
					string objectID;
					string actionTypeString;
					CommonFunctions.GetIDsFromKey(objectIDAndActionEnumerator.Current.Key, out objectID, out actionTypeString);
					// The action type is stored in the key as its integer, so it is parsed back
					// here.
					LogActionType actionType = (LogActionType)int.Parse(actionTypeString);
					Hashtable actions = objectIDAndActionEnumerator.Current.Value;
					StringBuilder actionInfoBuilder = new StringBuilder();
					IDictionaryEnumerator actionEnum = actions.GetEnumerator();
					while (actionEnum.MoveNext())
					{
						string action = (string)actionEnum.Key;
						Hashtable actionKeys = (Hashtable)actionEnum.Value;
						if (actionInfoBuilder.Length > 0)
						{
							actionInfoBuilder.Append("; ");
						}
						if (actionKeys != null && actionKeys.Count > 0)
						{
							StringBuilder actionKeysBuilder = new StringBuilder();
							IDictionaryEnumerator actionKeysEnum = actionKeys.GetEnumerator();
							while (actionKeysEnum.MoveNext())
							{
								if (actionKeysBuilder.Length > 0)
								{
									actionKeysBuilder.Append(",");
								}
								actionKeysBuilder.Append(actionKeysEnum.Key);
							}
							actionInfoBuilder.AppendFormat("{0}: {1}", action.ToLower(), actionKeysBuilder.ToString());
						} 
						else 
						{
							actionInfoBuilder.Append(action.ToLower());
						}
					}
					string key = CommonFunctions.GetKey(objectName, objectIDAndActionEnumerator.Current.Key);
					// Each entry's time was stored under this key when the entry was made, so the
					// lookup finds it.
					DateTime updatedTime = logUpdateTimes[key];
					res.AddNewRow(objectName, objectID, actionType, actionInfoBuilder.ToString(), updatedTime);
				}

			}
			return res;
		}
	}
}
