using System;
using System.Collections.Generic;

namespace SiteFID_Monitor
{
	/// <summary>
	/// All storage goes through the base class's list; the m_devices field is never read or
	/// written.
	/// </summary>
	public class BTDeviceCollection : System.Collections.CollectionBase
	{
		private List<BTDevice> m_devices = new List<BTDevice>();

		// Initializes a new empty instance of the BTDeviceCollection class.
		public BTDeviceCollection()
		{
		}

		// Initializes a new instance of the BTDeviceCollection class, containing elements
		// copied from another collection.
		public BTDeviceCollection(BTDeviceCollection coll)
		{
			// Throws if coll is null; the elements are shared with coll, not cloned.
			this.InnerList.AddRange(coll);
		}

		// Represents the entry at the specified index of the BTDeviceCollection.
		public BTDevice this[int index]
		{
			get
			{
				// The cast throws if the stored item is not a BTDevice.
				return ((BTDevice)(List[index]));
			}
			set
			{
				List[index] = value;
			}
		}

		// Adds an object to the end of the BTDeviceCollection.
		public virtual int Add(BTDevice value)
		{
			return (List.Add(value));
		}

		// Determines whether a specific BTDevice value is in the BTDeviceCollection.
		public bool Contains(BTDevice value)
		{
			return (List.Contains(value));
		}

		// Return the zero-based index of the first occurrence of a value in the BTDeviceCollection.
		public int IndexOf(BTDevice value)
		{
			return (List.IndexOf(value));
		}

		// Inserts an element into the BTDeviceCollection at the specified index.
		public void Insert(int index, BTDevice value)
		{
			List.Insert(index, value);
		}

		// Removes a specific element from the BTDeviceCollection.
		public void Remove(BTDevice value)
		{
			List.Remove(value);
		}
	}
}
