using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;

namespace Brimeto.LandSurveyMobile.Common
{
  /// <summary>
  /// SimpleXmlParser provides an indexed access to an XML document/fragment
  /// using the names of the elements.
  /// 
  /// The names are built from the hierarchy of xml elements found in the
  /// supplied document, i.e.
  ///   <Result>
  ///     <Table Id="0">
  ///       <Row>
  ///         <Cell>Hello</Cell>
  ///       </Row>
  ///     </Table>
  ///   </Result>
  ///     The Id attribute of the "Table" element can be accessed as "Result.Table:Id".
  ///     The "Cell" element can be accessed as "Result.Table[].Row[].Cell".
  /// Attributes are indicated by the ':' between element and attribute name.
  /// A '[]' at the end of an element name indicates the index must be specified.
  /// Use the index method to get the number of indexed elements.
  /// For cases where an element may contain many children of the same name, the
  /// '[0]' may be used to enumerate the indexed children, i.e.
  ///   "Output.Data.Row[0]" "Output.Data.Row[1]" "Output.Data.Row[2]" etc
  /// Will return the xml in each of the "Row" element.
  /// </summary>
  public class SimpleXmlParser
  {
    /// <summary>
    /// Holds one parsed value; LastIndex counts repeats of the same name, so 0 means the name was
    /// seen once.
    /// </summary>
    private class Element
    {
      public string Value;
      public int LastIndex = 0;
      public Element(string value)
      {
        Value = value;
      }
      public override string ToString()
      {
        return Value + " [" + LastIndex.ToString() + "]";
      }
    }
    /// <summary>
    /// A dictionary of the xml document/fragment keyed by name as described above.
    /// </summary>
    Dictionary<string, Element> valueTable;
    /// <summary>
    /// The original xml document/fragment
    /// </summary>
    string xmlString;

    /// <summary>
    /// Create a parser for a xml document/fragment given a string
    /// </summary>
    /// <param name="xmlString">an xml document/fragment</param>
    public SimpleXmlParser(String xmlString)
    {
      this.xmlString = xmlString;
      // Parses eagerly, so a malformed string throws XmlException from the constructor rather than
      // on first lookup.
      ParseXML();
    }
    /// <summary>
    /// Create a parser for xml contained in a file
    /// </summary>
    /// <param name="xmlFile">an xml document/fragment</param>
    public SimpleXmlParser(FileInfo xmlFile)
    {
      using (StreamReader reader = xmlFile.OpenText())
      {
        xmlString = reader.ReadToEnd();
        reader.Close();
      }
      ParseXML();
    }
    protected void ParseXML()
    {
      try
      {
        NameTable nametable = new NameTable();
        XmlNamespaceManager namespaceMgr = new XmlNamespaceManager(nametable);
        XmlParserContext context = new XmlParserContext(null, namespaceMgr, null, XmlSpace.None);
        // Reading as XmlNodeType.Element accepts a fragment with several top-level elements, not
        // only a single-rooted document.
        XmlTextReader xreader = new XmlTextReader(xmlString, XmlNodeType.Element, context);
        // With no resolver, external entities and DTD references are not fetched while parsing.
        xreader.XmlResolver = null;
        valueTable = new Dictionary<string, Element>();
        ParseElement(xreader, "");
      }
      catch (Exception e)
      {
        // Any failure is rethrown as XmlException with the cause kept as InnerException.
        throw new XmlException("Error parsing response XML", e);
      }
    }
    /// <summary>
    /// An indexed accessor providing a means to retrieve an element/attribute using its name.
    /// </summary>
    /// <param name="dottedElementName">Name of the element or attribute</param>
    /// <param name="indices">If the element is indexed this provides the indices</param>
    /// <returns>String content of the element or attribute requested</returns>
    public string this[string dottedElementName, params int[] indices]
    {
      get
      {
        string name = ExpandNodeName(dottedElementName, indices);
        try
        {
          // A missing key is rethrown with the expanded name, e.g. "Result.Table[2].Row.Cell", so
          // the log shows what was looked up.
          return valueTable[name].Value;
        }
        catch (KeyNotFoundException)
        {
          throw new KeyNotFoundException("Key not found <" + name + ">");
        }
      }
    }
    public bool Exists(string dottedElementName, params int[] indices)
    {
      string name = ExpandNodeName(dottedElementName, indices);
      return valueTable.ContainsKey(name);
    }
    /// <summary>
    /// Like the indexer, but returns defaultValue instead of throwing when the name is absent.
    /// </summary>
    public string Get(string dottedElementName, string defaultValue, params int[] indices)
    {
      string name = ExpandNodeName(dottedElementName, indices);
      Element ret;
      if (valueTable.TryGetValue(name, out ret))
        return ret.Value;
      return defaultValue;
    }
    /// <summary>
    /// Returns the number of elements that match a given name
    /// </summary>
    /// <param name="dottedElementName"></param>
    /// <param name="indices"></param>
    /// <returns></returns>
    public int Count(string dottedElementName, params int[] indices)
    {
      // Count reads LastIndex of the first, unsuffixed entry; three <Row> siblings give LastIndex
      // 2 and a count of 3.
      string name = ExpandNodeName(dottedElementName, indices);
      if (valueTable.ContainsKey(name))
        return valueTable[name].LastIndex + 1;
      return 0;
    }
    /// <summary>
    /// Returns the xml contained within an element e.g. the nodes within a Maps element
    /// </summary>
    public SimpleXmlParser InnerNodes(string dottedElementName, params int[] indices)
    {
      // The trailing dot stops "Map" from also matching a sibling such as "MapSet".
      if (!dottedElementName.EndsWith("."))
        dottedElementName += ".";
      string name = ExpandNodeName(dottedElementName, indices);
      // The child shares the same Element objects; keys are re-rooted by removing the prefix, so
      // "Maps.Map:Id" becomes "Map:Id".
      SimpleXmlParser other = new SimpleXmlParser();
      foreach (KeyValuePair<string, Element> kvp in valueTable)
      {
        if (kvp.Key.StartsWith(name))
        {
          other.valueTable.Add(kvp.Key.Substring(name.Length), kvp.Value);
        }
      }
      return other;
    }
    /// <summary>
    /// Returns the original xml document.
    /// </summary>
    /// <returns>A string representation of the parsed xml</returns>
    public override string ToString()
    {
      return xmlString;
    }
    /// <summary>
    /// Fills each "[]" in turn with the next index; surplus indices are ignored. "[0]" is then
    /// removed because the first occurrence is stored with no suffix. For example, ("A[].B[]", 0,
    /// 2) gives "A[0].B[2]" and then "A.B[2]".
    /// </summary>
    private string ExpandNodeName(string name, params int[] indices)
    {
      if (indices.Length > 0)
      {
        for (int i = 0; i < indices.Length; i++)
        {
          int bracket = name.IndexOf("[]");
          if (bracket < 0)
            break;
          name = name.Insert(bracket + 1, indices[i].ToString());
        }
      }
      return name.Replace("[0]", "");
    }
    private SimpleXmlParser()
    {
      valueTable = new Dictionary<string, Element>();
    }
    private void ParseElement(XmlTextReader xreader, string outerNodeName)
    {
      while (xreader.Read())
      {
        bool isEmpty;
        Element outerElement;
        string nodeName;
        Element e;
        switch (xreader.NodeType)
        {
          case XmlNodeType.Element:
            {
              isEmpty = xreader.IsEmptyElement;
              // An element named InnerXml stores its raw inner markup as the value of the
              // enclosing element and ends that level.
              if (xreader.Name == "InnerXml")
              {
                if (valueTable.TryGetValue(outerNodeName, out outerElement))
                  outerElement.Value = xreader.ReadInnerXml();
                return;
              }
              nodeName = outerNodeName.Length == 0 ? xreader.Name : outerNodeName + "." + xreader.Name;
              e = null;
              // For a repeated name, the counter is kept on the first entry, and later siblings
              // are stored as "name[1]", "name[2]", and so on.
              if (valueTable.TryGetValue(nodeName, out e))
              {
                e.LastIndex++;
                nodeName += "[" + e.LastIndex.ToString() + "]";
              }
              // Every element gets an entry, empty until text arrives, so Exists and Count work
              // for elements with no text.
              valueTable.Add(nodeName, new Element(""));
              if (xreader.HasAttributes)
              {
                if (xreader.MoveToFirstAttribute())
                {
                  do
                  {
                    string attrName = nodeName + ":" + xreader.Name;
                    // A duplicate attribute name would make Add throw, which surfaces as an
                    // XmlException.
                    valueTable.Add(attrName, new Element(xreader.Value));
                  }
                  while (xreader.MoveToNextAttribute());
                }
              }
              // Empty elements produce no EndElement, so recursing into one would consume the
              // parent's end tag.
              if (!isEmpty)
                ParseElement(xreader, nodeName);
            }
            break;
          case XmlNodeType.EndElement:
            return;
          case XmlNodeType.Text:
            {
              // ReadString consumes the text up to the end tag, and the return ends this level.
              // Only the first text run of mixed content is kept.
              string text = xreader.ReadString();
              e = null;
              if (valueTable.TryGetValue(outerNodeName, out e))
                valueTable[outerNodeName] = new Element(text);
              else
                valueTable.Add(outerNodeName, new Element(text));
            }
            return;
          // CDATA is skipped entirely, so a value written only as CDATA stays an empty string.
          case XmlNodeType.CDATA:
          case XmlNodeType.Comment:
          case XmlNodeType.Whitespace:
          case XmlNodeType.XmlDeclaration:
            break;
        }
      }
    }
  }
}
