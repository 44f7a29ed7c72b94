using System;
using System.Xml;
using System.Collections;
using System.Globalization;

namespace Privitix.Protocols.Obex.FTPClient
{
	/// <summary>
	/// A file / folder class
	/// </summary>
	public class FileFolder
	{
		/// <summary>
		/// Holds file name
		/// </summary>
		private string	m_name				= "";

		/// <summary>
		/// Holds file size
		/// </summary>
		private long	m_size				= -1;

		/// <summary>
		/// Holds file created time
		/// </summary>
		private DateTime	m_created			= DateTime.MinValue;

		/// <summary>
		/// Holds file accessed time
		/// </summary>
		private DateTime	m_accessed			= DateTime.MinValue;

		/// <summary>
		/// Holds file modified time
		/// </summary>
		private DateTime	m_modified			= DateTime.MinValue;

		/// <summary>
		/// Is this a directory?
		/// </summary>
		private bool	m_isfolder			= false;

		/// <summary>
		/// Name of the file or folder
		/// </summary>
		public string Name { get { return m_name; } }

		/// <summary>
		/// Size of the file
		/// </summary>
		public long FileSize { get { return m_size; } }

		/// <summary>
		/// The created date	
		/// </summary>
		public DateTime FileCreated { get { return m_created; } }

		/// <summary>
		/// The accessed date
		/// </summary>
		public DateTime FileAccessed { get { return m_accessed; } }

		/// <summary>
		/// The modified date
		/// </summary>
		public DateTime FileModified { get { return m_modified; } }

		/// <summary>
		/// Is this entry a folder or a file?
		/// </summary>
		public bool IsFolder { get { return m_isfolder; } }

		/// <summary>
		/// Projected from a xml-node
		/// </summary>
		/// <param name="nodeData"></param>
		internal FileFolder(XmlNode nodeData)
		{			
			try
			{
				// file name
				if (nodeData.Attributes["name"] != null)
				{ m_name = nodeData.Attributes["name"].Value; }

				// file / folder size
				if (nodeData.Attributes["size"] != null)
				{ 
					try 
					{ m_size = Convert.ToInt64(nodeData.Attributes["size"].Value); }
					catch 
					{ m_size = -1; }
				}
				
				// is this a folder?
				m_isfolder = (nodeData.Name.Equals("folder") ? true : false);

				// try to parse dates for more info on the file

				if (nodeData.Attributes["created"] != null || nodeData.Attributes["modified"] != null || nodeData.Attributes["accessed"] != null)
				{
					string[] parseformats = {	"yyyyMMddTHHmmssZ",
												"yyyyMMddTHHmmss"};
					try 
					{ 
						if (nodeData.Attributes["created"] != null) 
						{ m_created = DateTime.ParseExact(nodeData.Attributes["created"].Value, parseformats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault); }
					}
					catch 
					{ m_created = DateTime.MinValue; }

					try 
					{ 
						if (nodeData.Attributes["modified"] != null) 
						{ m_modified = DateTime.ParseExact(nodeData.Attributes["modified"].Value, parseformats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault); }
					}
					catch 
					{ m_modified = DateTime.MinValue; }

					try 
					{ 
						if (nodeData.Attributes["accessed"] != null) 
						{ m_accessed = DateTime.ParseExact(nodeData.Attributes["accessed"].Value, parseformats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault); }
					}
					catch 
					{ m_accessed = DateTime.MinValue; }
				}
			}
			catch
			{ throw;	}
		}
	}

	/// <summary>
	/// A Filefolder List class
	/// </summary>
	public class FileFolderList
	{
		#region Declaration 
		private ArrayList m_arrayListFileFolderList = null;
		#endregion


		/// <summary>
		/// Constructor
		/// </summary>
		public FileFolderList()
		{
			m_arrayListFileFolderList = new ArrayList();
		}
		
		/// <summary>
		/// A property for accessing individual file folder items
		/// </summary>
		public FileFolder this[int index]
		{
			get
			{
				if (index >= 0 && index < m_arrayListFileFolderList.Count)
					return (FileFolder) m_arrayListFileFolderList[index];
				else
					throw new IndexOutOfRangeException();
			}
		}

		/// <summary>
		/// Count the number of items in the file folder.
		/// </summary>
		public int Count { get { return m_arrayListFileFolderList.Count; } }


		/// <summary>
		/// Convert to an array
		/// </summary>
		/// <returns></returns>
		public FileFolder[] ToArray()
		{
			return (FileFolder[])m_arrayListFileFolderList.ToArray(typeof(FileFolder));
		}

		/// <summary>
		/// Add a file folder item to the list
		/// </summary>
		/// <param name="value"></param>
		internal void Add(FileFolder value)
		{
			m_arrayListFileFolderList.Add(value);
		}

		/// <summary>
		/// Clear all items from the ffl
		/// </summary>
		internal void Clear()
		{
			m_arrayListFileFolderList.Clear();
		}
	}
}
