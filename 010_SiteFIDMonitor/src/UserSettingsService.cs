/*
 * Keeps one process-wide UserSettings object, loaded lazily from UserSettings.xml in the program
 * data directory and written back there by Save. The plug-in and dispose members only satisfy
 * their interfaces, returning true or doing nothing.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Norlanor;

namespace SiteFID_Monitor
{
	public class UserSettingsService : INorlanorPlugIn, IDisposable
	{
		static private UserSettings s_Settings;


		public UserSettingsService()
		{
		}


		static public UserSettings Settings
		{
			get
			{
				// The first access, or any access after null was assigned, triggers Load, which
				// leaves a settings object in place on every path.
				if (s_Settings == null)
					Load();
				return s_Settings;
			}

			set
			{
				s_Settings = value;
			}
		}


		static public void RestoreDefaults()
		{
			s_Settings = new UserSettings();
		}


		static public void Load()
		{
			try
			{
				string sFile = null;
				sFile = SiteMasterData.ProgramDataDirectory + Path.DirectorySeparatorChar + "UserSettings.xml";
				if (File.Exists(sFile))
				{
					FileStream fileStream = null;
					XmlSerializer serializer = null;
					fileStream = new FileStream(sFile, FileMode.Open, FileAccess.Read);
					try
					{
						serializer = new XmlSerializer(typeof(UserSettings));
						s_Settings = (UserSettings)serializer.Deserialize(fileStream);
					}
					finally
					{
						fileStream.Close();
					}
					fileStream = null;
					serializer = null;
					// A freshly loaded object matches the file, so it starts out not dirty.
					s_Settings.IsDirty = false;
				}
				else
					s_Settings = new UserSettings();
			}
			catch (Exception)
			{
				// Any read or parse failure falls back to defaults without notice, the same as a
				// missing file.
				s_Settings = new UserSettings();
			}
		}


		static public void Save()
		{
			// Writes s_Settings directly rather than through Settings, so no load happens here,
			// and file or serialization exceptions reach the caller.
			string sFile = null;
			sFile = SiteMasterData.ProgramDataDirectory + Path.DirectorySeparatorChar + "UserSettings.xml";
			StreamWriter streamWriter = null;
			XmlSerializer serializer = null;
			XmlSerializerNamespaces xmlNamespace = new XmlSerializerNamespaces();
			// Mapping the empty prefix to an empty namespace stops the serializer from adding xsi
			// and xsd declarations to the root element.
			xmlNamespace.Add("", "");
			streamWriter = new StreamWriter(sFile, false);
			serializer = new XmlSerializer(typeof(UserSettings));
			serializer.Serialize(streamWriter, s_Settings, xmlNamespace);
			streamWriter.Close();
			streamWriter = null;
			serializer = null;
			s_Settings.IsDirty = false;
		}

		#region INorlanorPlugIn Members

		public bool ConfigurePlugIn()
		{
			return true;
		}

		public string PlugInKey
		{
			get;
			set;
		}

		public bool StartPlugIn()
		{
			return true;
		}

		public bool StopPlugIn()
		{
			return true;
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
		}

		#endregion
	}
}
