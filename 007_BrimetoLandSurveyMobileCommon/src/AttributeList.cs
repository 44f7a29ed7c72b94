/*
 * Holds string key/value attributes plus an optional inner XML payload, as exchanged in request
 * and response messages. A byte buffer holding a "Request" element is parsed into the attributes
 * and InnerXml. ToXmlBytes writes the same data back out as a "Response" element with the payload
 * wrapped in "Payload". Equals compares content, and ToString masks any key containing "password".
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Return values from the Landfill helper application
    /// </summary>
    public class AttributeList : Dictionary<string, string>
    {
        // populated by XML parser; used (only) for results from "Download" task
        public string InnerXml = null;

        /// <summary>
        /// allows callers to pass any value type (bool, int...)
        /// </summary>
        /// <param name="key">key to update or add</param>
        /// <param name="value">new value</param>
        public void Add(string key, object value)
        {
            // Acts as add-or-replace: a duplicate key overwrites rather than throwing, and the
            // value is stored as its ToString() text, so a bool true is stored as "True".
            if (this.ContainsKey(key))
            {
                this[key] = value.ToString();
            }
            else
            {
                base.Add(key, value.ToString());
            }
        }

        public AttributeList()
            : base()
        {
        }

        public AttributeList(int capacity)
            : base(capacity)
        {
        }

        /// <summary>
        /// Copies the key/value pairs only; InnerXml is not copied and stays null.
        /// </summary>
        public AttributeList(AttributeList source)
            : base(source)
        {
        }

        /// <summary>
        /// When the buffer does not start with a "Request" element, the list stays empty and
        /// InnerXml stays null.
        /// </summary>
        public AttributeList(byte[] buffer, int index, int count)
        {
            using (MemoryStream ms = new MemoryStream(buffer, index, count))
            {
                XmlReaderSettings rdrSettings = new XmlReaderSettings();
                // Fragment conformance lets the reader accept content without an XML declaration
                // or document-level checks.
                rdrSettings.ConformanceLevel = ConformanceLevel.Fragment;
                rdrSettings.IgnoreWhitespace = true;
                rdrSettings.IgnoreComments = true;
                // A null resolver stops the reader from fetching any external resource named in
                // the input.
                rdrSettings.XmlResolver = null;

                using (XmlReader rdr = XmlReader.Create(ms, rdrSettings))
                {
                    if (rdr.IsStartElement() && rdr.Name == "Request")
                    {
                        if (rdr.MoveToFirstAttribute())
                        {
                            do
                            {
                                // C# prefers the Add(string, object) declared in this class over
                                // the inherited Add, so values pass through the overwrite logic
                                // above.
                                this.Add(rdr.Name, rdr.Value);
                            } while (rdr.MoveToNextAttribute());
                        }
                        // Read moves from the attributes to the next node; if there is none,
                        // InnerXml is left null.
                        if (rdr.Read())
                        {
                            this.InnerXml = rdr.ReadInnerXml();
                        }
                    }
                }
            }
        }

        /// <summary>
        ///  read or update an element in the collection
        /// </summary>
        /// <param name="name">key into the collection</param>
        /// <returns>the value associated with the name</returns>
        /// <exception cref="KeyNotFoundException">if <c>name</c> is not present</exception>
        public string this[string name]
        {
            get
            {
                try
                {
                    return base[name];
                }
                catch (KeyNotFoundException)
                {
                    // Rethrown with the key name so a missing attribute in an incoming message can
                    // be identified.
                    throw new KeyNotFoundException("Expected attribute was missing: " + name);
                }
            }
            set { base[name] = value; }
        }

        /// <summary>
        /// identify the request for the NetAgent
        /// </summary>
        /// <param name="obj">string or request</param>
        /// <returns>boolean</returns>
        public override bool Equals(object obj)
        {
            AttributeList other = obj as AttributeList;
            // The cheap count and payload checks run before any per-entry comparison.
            if (other == null || this.Count != other.Count)
            {
                return false;
            }
            if (InnerXml != other.InnerXml)
            {
                return false;
            }
            // A list compared with itself returns true here without walking its entries.
            if (Object.ReferenceEquals(this, other))
            {
                return true;
            }
            foreach (KeyValuePair<string, string> entry in this)
            {
                // ContainsKey is checked first so the indexer never throws; string != compares
                // values, not references.
                if (!other.ContainsKey(entry.Key)
                    || other[entry.Key] != entry.Value)
                {
                    return false;
                }
            }
            return true;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// Produces UTF-8 bytes of a single "Response" element with one attribute per entry, in
        /// dictionary enumeration order, and no XML declaration.
        /// </summary>
        public byte[] ToXmlBytes()
        {
            using (MemoryStream ms = new MemoryStream())
            {
                XmlWriterSettings wrtSettings = new XmlWriterSettings();
                wrtSettings.ConformanceLevel = ConformanceLevel.Fragment;
                wrtSettings.OmitXmlDeclaration = true;
                wrtSettings.Encoding = Encoding.UTF8;
                wrtSettings.NewLineOnAttributes = true;

                using (XmlWriter writer = XmlWriter.Create(ms, wrtSettings))
                {
                    writer.WriteStartElement("Response");
                    foreach (KeyValuePair<string, string> item in this)
                    {
                        writer.WriteAttributeString(item.Key, item.Value);
                    }

                    // InnerXml is written raw, without escaping, so it must already be well-formed
                    // XML for the output to parse.
                    if (!string.IsNullOrEmpty(this.InnerXml))
                    {
                        writer.WriteRaw("<Payload>" + InnerXml + "</Payload>");
                    }

                    // writer,close() will close the undelying stream, causing the MemoryStream
                    // to be inaccessible. Trigger all pending writes as writer.Close() would have done.
                    // reference: http://blogs.msdn.com/b/bclteam/archive/2006/07/10/660601.aspx
                    writer.WriteFullEndElement();
                    writer.Flush();
                }
                // ToArray is called inside the using block, while the MemoryStream is still open.
                return ms.ToArray();
            }
        }

        /// <summary>
        /// print the request/response
        /// </summary>
        /// <returns>string rep</returns>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine();
            foreach (KeyValuePair<string, string> entry in this)
            {
                // The match is case-insensitive and on any substring, so "UserPassword" and
                // "PASSWORD2" are masked too.
                if (entry.Key.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    sb.AppendLine(string.Format("{0} : {1}", entry.Key, "<Password field blanked>"));
                }
                else
                {
                    sb.AppendLine(string.Format("{0} : {1}", entry.Key, entry.Value));
                }
            }
            // The payload follows the attributes, indented by two spaces.
            if (!string.IsNullOrEmpty(InnerXml))
            {
                sb.AppendLine("Inner XML:");
                sb.AppendLine("  "+InnerXml);
            }
            return sb.ToString();
        }
    }
}
