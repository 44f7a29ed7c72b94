/*
 * Reads and writes objects as XML files with XmlSerializer, caching one serializer per type so
 * each type's serializer is built once. ToXMLFile and FromXMLFile log any exception and report
 * failure through their return values instead of throwing. Every write passes an empty namespace
 * map, so the output carries no namespace declarations on the root.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace Norlanor.Util
{
    public class XMLUtil
    {
        private const string LOGGER_NAME = "Nuvo.Util.XMLUtil";
        private static Dictionary<Type, XmlSerializer> 
            s_XmlSerializers;
        private static XmlSerializerNamespaces s_BlankNameSpace;
        private static bool s_isInitialized;

        private static void Initialize()
        {
            s_XmlSerializers = new Dictionary<Type, XmlSerializer>();
            s_BlankNameSpace = new XmlSerializerNamespaces();
            // Mapping an empty prefix to an empty namespace suppresses the default xsi and xsd
            // declarations.
            s_BlankNameSpace.Add("", "");
            s_isInitialized = true;
        }

        private static XmlSerializer GetXmlSerializer(Type dataType)
        {
            if (!s_isInitialized)
                Initialize();
            XmlSerializer aXmlSerializer;
            if (!s_XmlSerializers.TryGetValue(dataType, out aXmlSerializer))
            {
                // Building an XmlSerializer is costly, so each type's serializer is stored and
                // reused.
                aXmlSerializer = new XmlSerializer(dataType);
                s_XmlSerializers.Add(dataType, aXmlSerializer);
            }
            return aXmlSerializer;

        }

        public static bool ToXMLFile<T>(T t, String filePath)
        {
            bool returnValue = true;
            TextWriter aStreamWriter = null;
            try
            {
                // The existing file is deleted before anything else. If a later step fails, the
                // old contents are lost and the method returns false.
                if (File.Exists(filePath))
                    File.Delete(filePath);
                string directoryName = Path.GetDirectoryName(filePath);
                // A bare file name has an empty directory part, so no folder creation is attempted
                // for it.
                if (!String.IsNullOrEmpty(directoryName) && !Directory.Exists(directoryName))
                    Directory.CreateDirectory(directoryName);
                // Set Up Serialize Object
                XmlSerializer aSerializer = GetXmlSerializer(typeof(T));
                // Create Writer
                aStreamWriter = new StreamWriter(filePath);
                // Write out the xml
                aSerializer.Serialize(aStreamWriter, t, s_BlankNameSpace);
            }
            catch (Exception e)
            {
                LogManager.Log(LogLevel.ERROR, LOGGER_NAME, "Error occured in XMLUtil.ToXMLFile, see exception", e);
                returnValue = false;
            }
            finally
            {
                // The writer is closed even after a failure, so the file handle is released.
                if (aStreamWriter != null)
                {
                    aStreamWriter.Close();
                    aStreamWriter.Dispose();
                }
            }
            return returnValue;
        }
      
        public static T FromXMLFile<T>(String filePath)
        {
            T t = default(T);
            // A missing file, an unreadable file or XML that does not match T all return
            // default(T), e.g. null for a class, so callers must check the result.
            if (File.Exists(filePath))
            {
                TextReader aStreamReader = null;
                try
                {
                    // Set Up Serialize Object
                    XmlSerializer aSerializer = GetXmlSerializer(typeof(T));
                    // Create Reader
                    aStreamReader = new StreamReader(filePath);
                    // Read Xml File
                    t = (T)aSerializer.Deserialize(aStreamReader);
                }
                catch (Exception e)
                {
                    LogManager.Log(LogLevel.ERROR, LOGGER_NAME, "Error occured in XMLUtil.FromXMLFile, see exception", e);
                }
                finally
                {
                    if (aStreamReader != null)
                    {
                        aStreamReader.Close();
                        aStreamReader.Dispose();
                    }
                }
            }
            return t;
        }

    }

}
