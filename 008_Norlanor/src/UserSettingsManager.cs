/*
 * Load replaces the constructor's empty list with the file's contents and indexes each entry by
 * its lower-cased key. It then hooks ListChanged so that any edit sets the dirty flag, and starts
 * the save thread. The thread saves when the flag is set and then sleeps for up to a minute in
 * steps of five seconds. Dispose stops the loop, waits for it and saves anything still pending.
 * Add and Save lock the list; the typed getters cast the stored Value directly.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using Norlanor.Configuration;
using Norlanor.Util;

namespace Norlanor
{
	/// <summary>
	/// Keeps user settings in a BindingList saved to NorlanorSettings.xml under AppDataPath. A
	/// background thread writes the file while changes are pending.
	/// </summary>
	public class UserSettingsManager : IDisposable
	{
		private string _filePath;
		private BindingList<Setting> _settingList;
		private Dictionary<string, Setting> _settingDictionary;
		/// <summary>
		/// Set by ListChanged and cleared by Save; the save thread reads it outside any lock.
		/// </summary>
		private bool _isSettingListDirty;

		private bool _runSaveLoop;
		private Thread _saveThread;
		/// <summary>
		/// Starts signaled, so Dispose does not wait when Load never ran; Load resets it and
		/// SaveLoop sets it on exit.
		/// </summary>
		private ManualResetEvent _saveLoopExitedFlag;

		internal UserSettingsManager()
		{
			_settingList = new BindingList<Setting>();
			_settingList.AllowNew = true;
			_settingList.AllowRemove = true;
			_settingList.AllowEdit = true;

			_settingDictionary = new Dictionary<string, Setting>();

			_filePath = NorlanorCore.Instance.EnvironmentManager.AppDataPath + "NorlanorSettings.xml";
			_saveLoopExitedFlag = new ManualResetEvent(true);
		}

		/// <summary>
		/// The finalizer passes false, so it does nothing; saving and cleanup happen only through
		/// Dispose().
		/// </summary>
		~UserSettingsManager()
		{
			Dispose(false);
		}

		protected virtual void Dispose(bool Disposing)
		{
			if (Disposing)
			{
				_runSaveLoop = false;

				// The loop checks its stop flag after every five-second sleep, so it normally ends
				// within 6000 ms; after a timeout, disposal goes on anyway.
				_saveLoopExitedFlag.WaitOne(6000, false);

				if (_isSettingListDirty)
					Save();

				_settingDictionary.Clear();
				_settingDictionary = null;

				_settingList.ListChanged -= new ListChangedEventHandler(_settingList_ListChanged);
				_settingList.Clear();
				_settingList = null;
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private void _settingList_ListChanged(object sender, ListChangedEventArgs e)
		{
			_isSettingListDirty = true;
		}

		internal void Load()
		{
			// A missing or unreadable file gives null, which is replaced by an empty list.
			_settingList = XMLUtil.FromXMLFile<BindingList<Setting>>(_filePath);

			if (_settingList == null)
				_settingList = new BindingList<Setting>();

			// The handler is attached after loading, so the load itself does not mark the list
			// dirty.
			_settingList.ListChanged += new ListChangedEventHandler(_settingList_ListChanged);

			_settingDictionary.Clear();
			// Dictionary.Add throws on duplicate keys in the file. Keys are stored lower-cased, as
			// lookups lower-case the key.
			for (int i = 0; i < _settingList.Count; i++)
				_settingDictionary.Add(_settingList[i].Key.ToLower(), _settingList[i]);

			_saveLoopExitedFlag.Reset();
			_runSaveLoop = true;
			_saveThread = new Thread(SaveLoop);
			_saveThread.Name = "UserSettingsManager-SaveLoop";
			_saveThread.Priority = ThreadPriority.Normal;
			_saveThread.Start();
		}

		private void SaveLoop()
		{
			while (_runSaveLoop)
			{
				if (_isSettingListDirty)
					Save();

				// Twelve sleeps of 5000 ms give 60 seconds between saves. Checking after each
				// sleep lets Dispose stop the loop within five seconds.
				for (int i = 0; i < 12; i++)
				{
					Thread.Sleep(5000);
					if (!_runSaveLoop)
						break;
				}
			}

			_saveLoopExitedFlag.Set();
		}

		internal bool Save()
		{
			bool retVal = false;

			lock (_settingList)
			{
				// Cleared first, so a change made while the list is written marks it dirty again.
				_isSettingListDirty = false;
				retVal = XMLUtil.ToXMLFile<BindingList<Setting>>(_settingList, _filePath);
				if (!retVal)
					_isSettingListDirty = true;
			}

			return retVal;
		}

		/// <summary>
		/// Returns false when the key already exists in any letter case. The Add raises
		/// ListChanged, which marks the list for the next save.
		/// </summary>
		public bool AddUserSetting(Setting userSetting)
		{
			lock (_settingList)
			{
				if (_settingDictionary.ContainsKey(userSetting.Key.ToLower()))
					return false;

				_settingList.Add(userSetting);
				_settingDictionary.Add(userSetting.Key.ToLower(), userSetting);
			}
			return true;
		}

		/// <summary>
		/// Lower-cases the key to match how Load and AddUserSetting stored it. This lookup takes no
		/// lock.
		/// </summary>
		public Setting GetUserSetting(string key)
		{
			Setting retVal;
			
			if (_settingDictionary.TryGetValue(key.ToLower(), out retVal))
				return retVal;

			return null;
		}

		public string GetString(string key, string defaultValue)
		{
			Setting setting = GetUserSetting(key);
			// Each getter unboxes Value to its exact type, so a stored int read through GetDouble
			// throws InvalidCastException rather than converting.
			if (setting != null)
				return (string)setting.Value;

			return defaultValue;
		}

		public int GetInt32(string key, int defaultValue)
		{
			Setting setting = GetUserSetting(key);
			if (setting != null)
				return (int)setting.Value;

			return defaultValue;
		}

		public double GetDouble(string key, double defaultValue)
		{
			Setting setting = GetUserSetting(key);
			if (setting != null)
				return (double)setting.Value;

			return defaultValue;
		}

		public bool GetBoolean(string key, bool defaultValue)
		{
			Setting setting = GetUserSetting(key);
			if (setting != null)
				return (bool)setting.Value;

			return defaultValue;
		}

		public DateTime GetDateTime(string key, DateTime defaultValue)
		{
			Setting setting = GetUserSetting(key);
			if (setting != null)
				return (DateTime)setting.Value;

			return defaultValue;
		}

	}
}
