using System;
using System.Xml;
using System.Collections;

namespace Privitix.Protocols.Obex.OBEXService
{

	/// <summary>
	/// Used to describe the an Obex File Folder.
	/// Contains File and Folder objects.
	/// The folder objects may contain a folder listning (ObexFolderContent)
	/// </summary>
	public class ObexFolderItem : IComparable
	{
		private DateTime m_createdDate;
		private DateTime m_modifyDate;
		private DateTime m_accessedDate;
		private string m_name = string.Empty;
		private string m_shortPath = string.Empty;
		private string m_Path = string.Empty;

		internal ObexFolderItem(string name, string path)
		{
			m_name = name;
			m_Path = path;
			m_createdDate = new DateTime();
			m_modifyDate = new DateTime();
			m_accessedDate = new DateTime();
		}

		internal ObexFolderItem(string name, string path, DateTime created, DateTime modified, DateTime accessed)
		{
			m_name = name;
			m_Path = path;
			m_createdDate = created;
			m_modifyDate = modified;
			m_accessedDate = accessed;
		}

		/// <summary>
		/// Name of the item
		/// </summary>
		public virtual string Name
		{
			get { return m_name; }
			set { m_name = value; }
		}
		
		/// <summary>
		/// Short filepath of item
		/// </summary>
		public virtual string ShortPath
		{
			get { 
				return this.Path.Substring(0, this.Path.LastIndexOf(System.IO.Path.DirectorySeparatorChar));
			}
		}

		/// <summary>
		/// Path of item
		/// </summary>
		public virtual string Path
		{
			get { 
				if (m_Path.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
				{
					return m_Path.Substring(0, m_Path.Length - 1);
				}
				return m_Path;
			}
			set { 
				m_Path = value;
			}
		}

		/// <summary>
		/// Created date of this item
		/// </summary>
		public virtual DateTime Created
		{
			get { return m_createdDate; }
			set { m_createdDate = value; }
		}

		/// <summary>
		/// Modified date of this item
		/// </summary>
		public virtual DateTime Modified
		{
			get { return m_modifyDate; }
			set { m_modifyDate = value; }
		}

		/// <summary>
		/// Accessed date of this item
		/// </summary>
		public virtual DateTime Accessed
		{
			get { return m_accessedDate; }
			set { m_accessedDate = value; }
		}

		#region IComparable Members
		public int CompareTo(object obj)
		{
			return ((ObexFolderItem)obj).Path.CompareTo(this.Path);
		}

		#endregion

	}

	/// <summary>
	/// Used to describe an Obex File
	/// </summary>
	public class ObexFile : ObexFolderItem
	{
		private string m_sType = string.Empty;
		private long m_lSize = 0;

		public ObexFile(string name, string path) : base(name, path)
		{
			// Instantiate subsets
			m_lSize = 0;
		}

		/// <summary>
		/// Type of file
		/// </summary>
		public virtual string Type
		{
			get { return m_sType; }
			set { m_sType =  value; }
		}

		/// <summary>
		/// Size of the File
		/// </summary>
		public virtual long Size
		{
			get { return m_lSize; }
			set { m_lSize = value; }
		}
	}

	/// <summary>
	/// Used to describe an Obex File Folder.
	/// May contain a folder listning (ObexFolderListning)
	/// </summary>
	public class ObexFolder : ObexFolderItem
	{
		private ObexFolderContent m_obexFolderContent = null;
		private ObexFolder m_parrentFolder = null;


		public ObexFolder(string name, string path) : base(name, path)
		{
		}

		/// <summary>
		/// Returns a ObexFolder that the item is child of.
		/// </summary>
		public virtual ObexFolder ParrentFolder
		{
			get { return m_parrentFolder; }
			set { m_parrentFolder = value; }
		}
	}

	/// <summary>
	/// A container for ObexFolderItems.
	/// </summary>
	public class ObexFolderContent
	{
		private ArrayList m_obexFolderItems = null;

		internal ObexFolderContent()
		{
			m_obexFolderItems = new ArrayList();
		}

		/// <summary>
		/// By index
		/// </summary>
		public ObexFolderItem this[int index]
		{
			get
			{ return (ObexFolderItem)m_obexFolderItems[index];
			}
			set
			{
				m_obexFolderItems[index] = value;
			}
		}

		/// <summary>
		/// Adds an Obex folder Item (ObexFolder or ObexFile) to the folder listing.
		/// </summary>
		/// <param name="obexFolderItem"></param>
		public void Add(ObexFolderItem obexFolderItem)
		{
			m_obexFolderItems.Add(obexFolderItem);
		}

		/// <summary>
		/// Removes an Obex folder Item (ObexFolder or ObexFile) in the folder listing.
		/// Search for item in the colletion of object by name
		/// </summary>
		/// <param name="Name"></param>
		public void Remove(string Name)
		{
			// Itterate trough the items
			foreach(ObexFolderItem item in this.m_obexFolderItems)
			{
				// Find name
				if (item.Name.CompareTo(Name) == 0)
				{
					this.m_obexFolderItems.Remove(item);
					break;	// No need to itterate futher
				}
			}
		}



		/// <summary>
		/// Holds all information about a Obex Folder containt and the ObexFolderItems instantces
		/// in a XML document format
		/// </summary>
		/// <returns>XmlDocument that holds Obex Folder listning (with child ObexFolderItems) in standard XML format</returns>
		internal XmlDocument ToXml()
		{
			XmlDocument XMLdoc = new XmlDocument();

			try
			{
				// Add inirial keys for the XML file
				XmlDeclaration decl = XMLdoc.CreateXmlDeclaration("1.0", null, null);
				XmlElement root = XMLdoc.CreateElement("folder-listing");
				root.SetAttribute("version", "1.0");

				// Add the new nodes.
				XMLdoc.InsertBefore(decl, XMLdoc.DocumentElement);
				XMLdoc.AppendChild(root);

				// Allways add a parent folder
				XmlElement itemParrent = XMLdoc.CreateElement("parent-folder");
				root.AppendChild(itemParrent);

				// All the inner data in place for the new file

			
				foreach(ObexFolderItem item in this.m_obexFolderItems)
				{
					// Add folder item
					if (item.GetType() == typeof(ObexFolder))
					{
						// Create element
						XmlElement itemFolder = XMLdoc.CreateElement("folder");

						// Set attribs
						itemFolder.SetAttribute("name",item.Name);
						itemFolder.SetAttribute("modified", item.Modified.ToString("yyyyMMddTHHmmssZ"));
						itemFolder.SetAttribute("created", item.Created.ToString("yyyyMMddTHHmmssZ"));
						itemFolder.SetAttribute("accessed", item.Accessed.ToString("yyyyMMddTHHmmssZ"));

						// Append element
						root.AppendChild(itemFolder);
						XmlWhitespace crlref1= XMLdoc.CreateWhitespace("\n");
						root.InsertAfter(crlref1,root.LastChild);

					}// Add file item
					else if (item.GetType() == typeof(ObexFile))
					{
						// Create element
						XmlElement itemFile = XMLdoc.CreateElement("file");

						// Set attribs
						itemFile.SetAttribute("name",item.Name);
						itemFile.SetAttribute("modified", item.Modified.ToString("yyyyMMddTHHmmssZ"));
						itemFile.SetAttribute("created", item.Created.ToString("yyyyMMddTHHmmssZ"));
						itemFile.SetAttribute("accessed", item.Accessed.ToString("yyyyMMddTHHmmssZ"));
						itemFile.SetAttribute("type", ((ObexFile)item).Type);
						itemFile.SetAttribute("size", ((ObexFile)item).Size.ToString());

						// Append element
						root.AppendChild(itemFile);
						XmlWhitespace crlref1= XMLdoc.CreateWhitespace("\n");
						root.InsertAfter(crlref1,root.LastChild);

					}
				}
			}
			catch (Exception exc) 
			{
				// Rethrow exception
				throw exc;
			}
			return XMLdoc;
		}
	}
}
