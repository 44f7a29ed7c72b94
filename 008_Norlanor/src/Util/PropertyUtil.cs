/*
 * Each public method strips any bracket prefix, then gets the chain of property links for the
 * path: GetPropertyValue walks every link, SetPropertyValue sets the last one on its owner, and
 * GetPropertyType reads the last link's type. Chains are built once from live values and kept in a
 * static cache.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Norlanor.Util
{
	/// <summary>
	/// Resolves dotted property paths such as "A.B.C" against an object. A leading "[NorlanorCore]."
	/// or "[key]." resolves against the core or against the plug-in with that key. Resolved chains
	/// are cached per root type, or per instance for IExtendedAttributeSupporter.
	/// </summary>
	public class PropertyUtil
	{
		/// <summary>
		/// Shared by all callers with no lock. Entries are never removed, and empty chains are
		/// never stored.
		/// </summary>
		private static Dictionary<string, List<PropertyInfoEx>> s_propertyInfoExCache = new Dictionary<string, List<PropertyInfoEx>>();

		public static object GetPropertyValue(object dataObject, string propertyPath)
		{
			int index = 0;

			object rootObject = GetRootObject(dataObject, ref propertyPath);
			object retVal = rootObject;

			// A bracket prefix naming an unknown plug-in gives a null root, so the result is null.
			if (retVal != null)
			{
				List<PropertyInfoEx> propertyInfoExList = GetPropertyInfoExList(retVal, propertyPath);
				
				// A null value partway along the path ends the walk and returns null.
				while ((index < propertyInfoExList.Count) && (retVal != null))
				{
					retVal = propertyInfoExList[index].GetProperty(retVal);
					index++;
				}

				//Check whether property path actually refers to itself
				if (object.ReferenceEquals(retVal, rootObject))
					retVal = null;
			}
			
			return retVal;
		}

		public static bool SetPropertyValue(object dataObject, string propertyPath, object value)
		{
			bool retVal = false;

			object rootObject = GetRootObject(dataObject, ref propertyPath);

			if (rootObject != null)
			{
				// The path is already stripped here, so GetTargetObject's own GetRootObject call
				// returns rootObject unchanged, unless the remaining path itself begins with "[".
				object targetObj = GetTargetObject(rootObject, propertyPath);
				List<PropertyInfoEx> propertyInfoExList = GetPropertyInfoExList(rootObject, propertyPath);
				
				if ((targetObj != null) && (propertyInfoExList.Count > 0))
				{
					// For "A.B.C", targetObj is root.A.B, and the last link, C, is set on it.
					int index = propertyInfoExList.Count - 1;
					retVal = propertyInfoExList[index].SetProperty(targetObj, value);
				}
			}
			
			return retVal;
		}

		public static Type GetPropertyType(object dataObject, string propertyPath)
		{
			Type retVal = null;
			
			object rootObject = GetRootObject(dataObject, ref propertyPath);
			List<PropertyInfoEx> propertyInfoExList = (rootObject != null) ? GetPropertyInfoExList(rootObject, propertyPath) : new List<PropertyInfoEx>();

			if (propertyInfoExList.Count > 0)
			{
				int index = propertyInfoExList.Count - 1;
				retVal = propertyInfoExList[index].PropertyType;
			}

			return retVal;
		}

		private static object GetTargetObject(object dataObject, string propertyPath)
		{
			int index = 0;
			object retVal = GetRootObject(dataObject, ref propertyPath);
			List<PropertyInfoEx> propertyInfoExList = GetPropertyInfoExList(retVal, propertyPath);

			// Stops one link short, returning the object that owns the final property.
			while ((index < (propertyInfoExList.Count - 1)) && (retVal != null))
			{
				retVal = propertyInfoExList[index].GetProperty(retVal);
				index++;
			}

			return retVal;
		}

		/// <summary>
		/// propertyPath is rewritten in place when it has a bracket prefix. The +2 skips both "]"
		/// and the following ".", so "[NorlanorCore].Foo" leaves "Foo".
		/// </summary>
		private static object GetRootObject(object dataObject, ref string propertyPath)
		{
			object rootObject = null;

			if (propertyPath.StartsWith("["))
			{
				if (propertyPath.StartsWith("[NorlanorCore].", StringComparison.InvariantCultureIgnoreCase))
					rootObject = NorlanorCore.Instance;
				else if (propertyPath.Contains("]"))
					rootObject = NorlanorCore.Instance.GetPlugIn(propertyPath.Substring(1, propertyPath.IndexOf("]") - 1));

				// When the path has "[" but no "]", IndexOf gives -1, the root stays null and
				// Substring(1) drops only the bracket.
				propertyPath = propertyPath.Substring(propertyPath.IndexOf("]") + 2);
			}
			else
				rootObject = dataObject;

			return rootObject;
		}

		private static List<PropertyInfoEx> GetPropertyInfoExList(object rootObject, string propertyPath)
		{
			StringBuilder keyPath = new StringBuilder();

			if (rootObject is IExtendedAttributeSupporter)
			{
				// The GUID is written back to the object on first use, so later calls on the same
				// instance reuse its cached chains.
				if (((IExtendedAttributeSupporter)rootObject).EASGUID == Guid.Empty)
					((IExtendedAttributeSupporter)rootObject).EASGUID = Guid.NewGuid();

				keyPath.Append(((IExtendedAttributeSupporter)rootObject).EASGUID.ToString());
			}
			else
				keyPath.Append(rootObject.GetType().FullName);

			keyPath.Append(".");
			keyPath.Append(propertyPath);

			// Lower-casing makes cache hits ignore case. An example key is "norlanor.foo.bar.baz".
			string cacheKey = keyPath.ToString().ToLower();

			List<PropertyInfoEx> retVal;

			//Search cached list
			if (s_propertyInfoExCache.ContainsKey(cacheKey))
			{
				retVal = s_propertyInfoExCache[cacheKey];
			}
			else
			{
				retVal = BuildPropertyInfoExList(rootObject, propertyPath);
				if (retVal.Count > 0)
					s_propertyInfoExCache.Add(cacheKey, retVal);
			}

			return retVal;
		}

		/// <summary>
		/// Splits the path on '.' and resolves each segment against the live value reached so far,
		/// reading that value to move to the next segment. An unresolved segment or a null value
		/// clears the list, and since empty lists are not cached, the next call tries again.
		/// </summary>
		private static List<PropertyInfoEx> BuildPropertyInfoExList(object rootObject, string propertyPath)
		{
			List<PropertyInfoEx> retVal = new List<PropertyInfoEx>();
			string[] pathArray = propertyPath.Split('.');
			int upperBound = pathArray.GetUpperBound(0);

			object currentObj = rootObject;

			for (int i = 0; i <= upperBound; i++)
			{
				if (currentObj != null)
				{
					PropertyInfoEx propInfoEx = PropertyInfoEx.Create(currentObj, pathArray[i]);

					if (propInfoEx != null)
					{
						retVal.Add(propInfoEx);
						currentObj = propInfoEx.GetProperty(currentObj);
					}
					else
					{
						retVal.Clear();
						break;
					}
				}
				else
				{
					retVal.Clear();
					break;
				}
			}

			return retVal;
		}

	}

}
