/*
 * Keeps a coordinate system choice and moves it between the Brimeto coordinate system component
 * and a .dat file in the program data directory. PopulateList reads the zone groups of the GeoData
 * database into SystemList, and choosing a SelectedSystemRecord refills ZoneList and selects its
 * first zone. CreateCoordinateDatFile serializes the selected zone through the component and
 * stores the bytes in a .dat file named after the zone key, recording it in CoordinateDatFile.
 * ExtractCoordinateSystemRecords reverses this from that file, so CoordinateDatFile must be set
 * first. The nested Utils finds the component classes by reflection over loaded assemblies.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using CSDLib;
using System.Runtime.InteropServices;
using System.Linq;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Holds the systems and zones read from the Brimeto database, the selected system and zone,
    /// and the .dat file that stores the chosen zone. Every property setter routed through
    /// PropertyChanged sets IsDirty.
    /// </summary>
    public class CoordinateSystem
    {
        /// <summary>
        /// Set by PropertyChanged and exposed through IsDirty; nothing in this class clears it.
        /// </summary>
        private bool m_isDirty;
        /// <summary>
        /// Set by WriteToDatFile and WriteBinaryInfoToDatFile to the file they used;
        /// ExtractCoordinateSystemRecords reads its FileName.
        /// </summary>
        private ExternalFileReference m_CoordinateDatFile;
        /// <summary>
        /// Static, so one flag is shared by every instance: ExtractCoordinateSystemRecords sets it
        /// true and ReplaceBytes sets it false once the searched sequence is no longer found, which
        /// ends the replace loop.
        /// </summary>
        public static bool keepgoing = true;

        [XmlIgnoreAttribute]
        public List<SystemRecord> SystemList
        {
            get { return m_SystemList; }
            // Assigning a new list marks the object dirty, but PopulateList refills m_SystemList
            // in place and so does not.
            set
            {
                m_SystemList = value;
                PropertyChanged();
            }
        }
        private string m_CoordinateUnits = "";
        private List<SystemRecord> m_SystemList = new List<SystemRecord>();
        [XmlIgnoreAttribute]
        public List<ZoneRecord> ZoneList
        {
            get { return m_ZoneList; }
            set
            {
                m_ZoneList = value;
                PropertyChanged();
            }
        }
        private List<ZoneRecord> m_ZoneList = new List<ZoneRecord>();
        private SystemRecord m_SelectedSystemRecord;
        [XmlIgnoreAttribute]
        public SystemRecord SelectedSystemRecord
        {
            get
            {
                // A placeholder wrapping null is created on first read, so this getter, like the
                // SelectedZoneRecord getter, never returns null.
                if (m_SelectedSystemRecord == null)
                {
                    m_SelectedSystemRecord = new SystemRecord(null);
                }
                return m_SelectedSystemRecord;
            }
            // Zones are read through a collection indexed from 1 to Count. An error while reading
            // is logged, not thrown, and leaves ZoneList partly filled; if no zone was added, the
            // previous SelectedZoneRecord stays selected.
            set
            {
                m_SelectedSystemRecord = value;
                try
                {
                    // The list object itself is emptied and refilled, so any other holder of the
                    // same list, such as a clone, sees the new zones too.
                    ZoneList.Clear();
                    if (m_SelectedSystemRecord.systemRecord != null)
                    {
                        for (int i = 1; i <= m_SelectedSystemRecord.systemRecord.Zones.Count; i++)
                        {
                            ZoneList.Add(new ZoneRecord((IZoneRecord)m_SelectedSystemRecord.systemRecord.Zones.Item(i)));
                        }
                    }
                }
                catch (System.Exception e)
                {
                    LoggingService.Log('E', "Error in setting coord system:" + e.Message);
                }
                if (ZoneList.Count > 0)
                {
                    SelectedZoneRecord = ZoneList[0];
                }

                PropertyChanged();
            }
        }
        private ZoneRecord m_SelectedZoneRecord;
        [XmlIgnoreAttribute]
        public ZoneRecord SelectedZoneRecord
        {
            get
            {
                if (m_SelectedZoneRecord == null)
                {
                    m_SelectedZoneRecord = new ZoneRecord(null);
                }
                return m_SelectedZoneRecord;
            }
            set
            {
                m_SelectedZoneRecord = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// With CoordinateDatFile, the only public read-write property without XmlIgnore, so these
        /// two are what an XmlSerializer writes and reads back.
        /// </summary>
        public string CoordinateUnits
        {
            get { return m_CoordinateUnits; }
            set
            {
                m_CoordinateUnits = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Builds "system zone datum" with a space after each of the first two parts; for example,
        /// a system "A" with zone "B" and no datum gives "A B ", and a zone without a name gives
        /// just "A ". The null check always passes because the getter creates a placeholder.
        /// </summary>
        public string GetDisplayString()
        {
            string retVal = "";
            if (SelectedSystemRecord != null)
            {
                retVal = retVal + SelectedSystemRecord.Name + " ";
                if (!string.IsNullOrEmpty(SelectedZoneRecord.Name))
                {
                    retVal = retVal + SelectedZoneRecord.Name + " ";
                    if (!string.IsNullOrEmpty(SelectedZoneRecord.DatumName))
                    {
                        retVal = retVal + SelectedZoneRecord.DatumName;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Unlike the other setters, this one does not mark the object dirty.
        /// </summary>
        public ExternalFileReference CoordinateDatFile
        {
            get { return m_CoordinateDatFile; }
            set { m_CoordinateDatFile = value; }
        }

        /// <summary>
        /// A shallow copy: lists, records and the file reference are shared with the original.
        /// Assigning SelectedSystemRecord on the copy clears and refills the ZoneList it shares
        /// with the original and selects its first zone; the next line then restores the original's
        /// zone. The copy ends with IsDirty true.
        /// </summary>
        public object Clone()
        {
            CoordinateSystem newItem = new CoordinateSystem();
            newItem.CoordinateUnits = this.CoordinateUnits;
            newItem.CoordinateDatFile = this.CoordinateDatFile;
            newItem.SystemList = this.SystemList;
            newItem.ZoneList = this.ZoneList;
            newItem.SelectedSystemRecord = this.SelectedSystemRecord;
            newItem.SelectedZoneRecord = this.SelectedZoneRecord;

            return newItem;
        }

        /// <summary>
        /// Writes the text under the selected zone's datum name and returns true; without a datum
        /// name nothing is written and false is returned.
        /// </summary>
        public bool WriteToDatFile(string tranformerSettingsString)
        {
            if (!string.IsNullOrEmpty(SelectedZoneRecord.DatumName))
            {
                string datfile = CoordinateFileDirectory + SelectedZoneRecord.DatumName + ".dat";
                // An existing file is left as it is, yet the reference below still points at it,
                // so the stored content may differ from the string passed in.
                if (!File.Exists(datfile))
                {
                    FileStream fs = new FileStream(datfile, FileMode.Create);
                    using (StreamWriter sr = new StreamWriter(fs, Encoding.Default))
                    {
                        sr.Write(tranformerSettingsString);
                    }
                }
                m_CoordinateDatFile = new ExternalFileReference(datfile, "COORDINATE SYSTEM");
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Same as WriteToDatFile but names the file after the zone record's Key and writes raw
        /// bytes; a failed write returns false without touching m_CoordinateDatFile.
        /// </summary>
        public bool WriteBinaryInfoToDatFile(byte[] tranformerSettingsString)
        {
            if (!string.IsNullOrEmpty(SelectedZoneRecord.zoneRecord.Key))
            {
                string datfile = CoordinateFileDirectory + SelectedZoneRecord.zoneRecord.Key + ".dat";
                if (!File.Exists(datfile))
                {
                    try
                    {
                        BinaryWriter writeStream = null;
                        writeStream = new BinaryWriter(File.Open(datfile, FileMode.Create), Encoding.Default);
                        writeStream.Write(tranformerSettingsString);
                        writeStream.Flush();
                        writeStream.Close();
                    }
                    catch
                    {
                        return false;
                    }
                }
                m_CoordinateDatFile = new ExternalFileReference(datfile, "COORDINATE SYSTEM");
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Returns null for an empty path, a missing file or a FileNotFoundException; other I/O
        /// exceptions reach the caller.
        /// </summary>
        public byte[] ReadBinaryInfoDatFile(string datFile)
        {
            if (string.IsNullOrEmpty(datFile) || !System.IO.File.Exists(datFile))
                return null;

            try
            {
                using (FileStream fs = new FileStream(datFile, FileMode.Open, FileAccess.Read))
                {
                    //Synchronous read a bit simpler than asynchronous version.
                    byte[] data = new byte[fs.Length];
                    int toBeRead = (int)fs.Length;
                    int read = 0;
                    // Read may return fewer bytes than asked, so the loop continues until the
                    // whole length is read; a zero return stops it early, leaving the remaining
                    // bytes zero.
                    while (toBeRead > 0)
                    {
                        int n = fs.Read(data, read, toBeRead);
                        if (n == 0)
                            break;
                        read += n;
                        toBeRead -= n;
                    }
                    return data;
                }
            }
            catch (FileNotFoundException fnfe)
            {
                Console.WriteLine(fnfe.Message);
            }

            return null;
        }

        /// <summary>
        /// Returns an empty string when the path is empty or the file is missing, otherwise the
        /// whole file decoded with Encoding.Default.
        /// </summary>
        public string ReadDatFile(string datFile)
        {
            if (string.IsNullOrEmpty(datFile) || !System.IO.File.Exists(datFile))
                return "";

            string retVal = null;

            StreamReader f = null;
            f = new StreamReader(datFile, Encoding.Default);
            retVal = f.ReadToEnd();
            f.Close();
            f.Dispose();

            return retVal;
        }
        /// <summary>
        /// Recreates the component, reads the stored zone bytes, rewrites every occurrence of a
        /// two-byte sequence as one byte, and has the component read the result back as a zone
        /// record. Only an empty file name gives false; errors inside the try block are logged and
        /// still return true.
        /// </summary>
        public bool ExtractCoordinateSystemRecords()
        {
            if (string.IsNullOrEmpty(m_CoordinateDatFile.FileName))
                return false;

            try
            {
                string brimetoCoordSystem = "Brimeto Coordinate System Database Component";
                string brimetoCoordSystemClass = "Brimeto.CoordinateSystemDatabase.CSIB";
                int hresult;
                Guid CLSID_Ident;
                hresult = Utils.CLSIDFromProgID(brimetoCoordSystemClass, out CLSID_Ident);

                Object objfactory;
                Guid IID_IClassFactory2 = Utils.IID_IClassFactory2;

                Object unknown = null;
                Guid IID_IUnknown = Utils.IID_IUnknown;

                int serr = CoordinateSystem.Utils.CoGetClassObject(ref CLSID_Ident,
                    CoordinateSystem.Utils.CLSCTX.INPROC_SERVER, System.IntPtr.Zero,
                    ref IID_IClassFactory2, out objfactory);
                CoordinateSystem.Utils.IClassFactory2 iclassFac = (CoordinateSystem.Utils.IClassFactory2)objfactory;
                serr = iclassFac.CreateInstanceLic(null, null, ref IID_IUnknown, brimetoCoordSystem, out unknown);

                if (serr != 0)
                {
                    Marshal.ThrowExceptionForHR(serr);
                }

                ICSIB csib = (ICSIB)unknown;

                byte[] zoneBytes = ReadBinaryInfoDatFile(m_CoordinateDatFile.FileName);

                // The first ReplaceBytes call sets keepgoing false if there is no match, so the
                // loop never runs; otherwise each pass replaces one occurrence until none is left.
                // For example, two occurrences take the first call plus two passes, the second
                // pass finding nothing.
                keepgoing = true;
                zoneBytes = ReplaceBytes(zoneBytes, new byte[] { 0x5f, 0x30 }, new byte[] { 0x00 });
                while (keepgoing)
                {
                    zoneBytes = ReplaceBytes(zoneBytes, new byte[] { 0x5f, 0x30 }, new byte[] { 0x00 });
                }

                IRecord recRead = csib.Read(zoneBytes);
                IZoneRecord zrec = recRead as IZoneRecord;
                SelectedZoneRecord = new ZoneRecord(zrec);
                // Sets the field on the current system record instead of assigning
                // SelectedSystemRecord, so ZoneList is not rebuilt; only the zone assignment above
                // marks the object dirty.
                SelectedSystemRecord.systemRecord = zrec.Group;
            }
            catch (System.Exception e)
            {
                LoggingService.Log('E', "Error extracting coord system records:" + e.Message);
            }
            return true;
        }

        /// <summary>
        /// Returns the start index of the first occurrence of find in src, or -1. For example, src
        /// {1,1,2} and find {1,2}: a partial match at index 0 fails at index 1, the scan restarts
        /// at index 1 and matches, giving 2 - 1 = 1.
        /// </summary>
        public int FindBytes(byte[] src, byte[] find)
        {
            int index = -1;
            int matchIndex = 0;
            // handle the complete source array
            for (int i = 0; i < src.Length; i++)
            {
                if (src[i] == find[matchIndex])
                {
                    if (matchIndex == (find.Length - 1))
                    {
                        index = (i - matchIndex);
                        break;
                    }
                    matchIndex++;
                }
                else
                {
                    // Rewinds to the byte after where the partial match began, since the loop
                    // increment then moves one past it, so overlapping starts are not skipped.
                    i -= matchIndex;
                    matchIndex = 0;
                }

            }
            return index;
        }

        /// <summary>
        /// Replaces only the first occurrence. For example, a 10-byte src with a 2-byte search
        /// found at index 4 and a 1-byte repl gives 9 bytes: 4 copied, 1 replacement, then the last
        /// 4 of src.
        /// </summary>
        public byte[] ReplaceBytes(byte[] src, byte[] search, byte[] repl)
        {
            byte[] dst = null;
            int index = FindBytes(src, search);
            if (index >= 0)
            {
                dst = new byte[src.Length - search.Length + repl.Length];
                // before found array
                Buffer.BlockCopy(src, 0, dst, 0, index);
                // repl copy
                Buffer.BlockCopy(repl, 0, dst, index, repl.Length);
                // rest of src array
                Buffer.BlockCopy(
                    src,
                    index + search.Length,
                    dst,
                    index + repl.Length,
                    src.Length - (index + search.Length));
            }
            else
            {
                // Returning src unchanged while clearing the static flag is what tells the loop in
                // ExtractCoordinateSystemRecords to stop.
                keepgoing = false;
                return src;
            }
            return dst;
        }


        /// <summary>
        /// Serializes the selected zone through the component, stores the bytes with
        /// WriteBinaryInfoToDatFile and returns them decoded as Encoding.Default text; any error is
        /// logged and an empty string returned.
        /// </summary>
        public string CreateCoordinateDatFile()
        {
            string retVal = "";
            try
            {
                string brimetoCoordSystem = "Brimeto Coordinate System Database Component";
                string brimetoCoordSystemClass = "Brimeto.CoordinateSystemDatabase.CSIB";
                int hresult;
                Guid CLSID_Ident;
                hresult = Utils.CLSIDFromProgID(brimetoCoordSystemClass, out CLSID_Ident);

                Object objfactory;

                Guid IID_IClassFactory2 = Utils.IID_IClassFactory2;

                hresult = Utils.CoGetClassObject(ref CLSID_Ident, Utils.CLSCTX.INPROC_SERVER,
                      IntPtr.Zero, ref IID_IClassFactory2, out objfactory);

                Object unknown = null;

                Guid IID_IUnknown = Utils.IID_IUnknown;
                Utils.IClassFactory2 iclassFac = (CoordinateSystem.Utils.IClassFactory2)objfactory;
                hresult = iclassFac.CreateInstanceLic(null, null, ref IID_IUnknown, brimetoCoordSystem, out unknown);

                if (hresult != 0)
                {
                    Marshal.ThrowExceptionForHR(hresult);
                }

                ICSIB csib = (ICSIB)unknown;

                // The component returns the serialized zone as an object, which is then treated as
                // a byte array.
                object selectedZoneRecordtmp = csib.Write(SelectedZoneRecord.zoneRecord, null, null);

                byte[] barray = selectedZoneRecordtmp as byte[];

                // The boolean result is ignored, so the text is returned even if no file was
                // written, and an existing file is not replaced.
                WriteBinaryInfoToDatFile(barray);
                retVal = System.Text.Encoding.Default.GetString(barray, 0, barray.Count());
            }
            catch (System.Exception e)
            {
                LoggingService.Log('E', "Error creating coord dat file:" + e.Message);
            }

            return retVal;
        }
        [XmlIgnoreAttribute]
        public string CoordinateFileDirectory
        {
            // Creates the directory on each read if it is missing; the trailing separator lets
            // callers append a file name directly.
            get
            {
                string directory = SiteMasterData.ProgramDataDirectory + System.IO.Path.DirectorySeparatorChar;
                if (!Directory.Exists(directory))
                {
                    Directory.CreateDirectory(directory);
                }
                return directory;
            }
        }
        /// <summary>
        /// The ole32 calls used to create the Brimeto COM objects. There is no COM runtime here: a
        /// ProgID names the loaded class whose ProgId attribute fits, and its class factory makes it.
        /// </summary>
        private class Utils
        {
            /// <summary>
            /// Returned when no class matches; callers that check the result pass it to
            /// Marshal.ThrowExceptionForHR to get an exception.
            /// </summary>
            private const int REGDB_E_CLASSNOTREG = unchecked((int)0x80040154);

            /// <summary>
            /// Only rclsid is used: the context, server info and interface ID are ignored, and a
            /// match always yields a ClassFactory for the found class.
            /// </summary>
            public static int CoGetClassObject(
                 ref Guid rclsid,
                 CLSCTX dwClsContext,
                 IntPtr pServerInfo,
                 ref Guid riid,
                 out Object ppv)
            {
                Guid clsid = rclsid;
                Type type = FindClass(t => t.GUID == clsid);
                ppv = type == null ? null : new ClassFactory(type);
                return type == null ? REGDB_E_CLASSNOTREG : 0;
            }

            /// <summary>
            /// Needs an exact match of the ProgIdAttribute value; with no match pclsid is left
            /// empty and the error code returned.
            /// </summary>
            public static int CLSIDFromProgID(string lpszProgID, out Guid pclsid)
            {
                Type type = FindClass(t => Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute)) is ProgIdAttribute attr && attr.Value == lpszProgID);
                pclsid = type == null ? Guid.Empty : type.GUID;
                return type == null ? REGDB_E_CLASSNOTREG : 0;
            }

            /// <summary>
            /// Returns the first public, non-abstract class, in assembly load order, that fits;
            /// dynamic assemblies are skipped because GetExportedTypes does not support them.
            /// </summary>
            private static Type FindClass(Predicate<Type> fits)
            {
                foreach (System.Reflection.Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    if (assembly.IsDynamic)
                        continue;
                    foreach (Type type in assembly.GetExportedTypes())
                    {
                        if (type.IsClass && !type.IsAbstract && fits(type))
                            return type;
                    }
                }
                return null;
            }

            /// <summary>Makes instances of one class; a licence key is the component's own and is
            /// handed on unread.</summary>
            private class ClassFactory : IClassFactory2
            {
                private readonly Type m_type;

                public ClassFactory(Type type) { m_type = type; }

                /// <summary>
                /// pUnkOuter and riid are ignored; Activator.CreateInstance needs a public
                /// parameterless constructor on the found type.
                /// </summary>
                public int CreateInstance(object pUnkOuter, ref Guid riid, out object ppvObject)
                {
                    ppvObject = Activator.CreateInstance(m_type);
                    return 0;
                }

                /// <summary>
                /// LockServer, GetLicInfo and RequestLicKey do nothing and report success.
                /// </summary>
                public void LockServer(int fLock) { }

                public int GetLicInfo(IntPtr licInfo) { return 0; }

                public int RequestLicKey(uint dwReserved, out string pbstrKey)
                {
                    pbstrKey = null;
                    return 0;
                }

                public int CreateInstanceLic(object pUnkOuter, object pUnkReserved, ref Guid riid, string bstrKey, out object ppvObject)
                {
                    return CreateInstance(pUnkOuter, ref riid, out ppvObject);
                }
            }

            #region Need these for Interface ID

            /// <summary>
            /// Passed as riid arguments in the calls above, where the ClassFactory ignores them.
            /// </summary>
            public static readonly Guid IID_IUnknown = new Guid("00000000-0000-0000-C000-000000000046");
            public static readonly Guid IID_IClassFactory = new Guid("00000001-0000-0000-C000-000000000046");
            public static readonly Guid IID_IClassFactory2 = new Guid("B196B28F-BAB4-101A-B69C-00AA00341D07");
            #endregion

            #region Need These to create instances of COM

            [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
            Guid("00000001-0000-0000-C000-000000000046")]
            public interface IClassFactory
            {
                [PreserveSig]
                int CreateInstance([In, MarshalAs(UnmanagedType.Interface)] object pUnkOuter, [In] ref Guid riid, [MarshalAs(UnmanagedType.Interface)] out object ppvObject);
                void LockServer([In] int fLock);
            }

            /// <summary>
            /// Repeats the two IClassFactory members first, matching the COM layout in which this
            /// interface extends IClassFactory.
            /// </summary>
            [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("B196B28F-BAB4-101A-B69C-00AA00341D07")]
            public interface IClassFactory2
            {
                [PreserveSig]
                int CreateInstance([In, MarshalAs(UnmanagedType.Interface)] object pUnkOuter, [In] ref Guid riid, [MarshalAs(UnmanagedType.Interface)] out object ppvObject);
                void LockServer([In] int fLock);
                [PreserveSig]
                int GetLicInfo(IntPtr licInfo);
                [PreserveSig]
                int RequestLicKey([In] uint dwReserved, out string pbstrKey);
                [PreserveSig]
                int CreateInstanceLic(
                    [In, MarshalAs(UnmanagedType.Interface)] object pUnkOuter,
                    [In, MarshalAs(UnmanagedType.Interface)] object pUnkReserved,
                    [In] ref Guid riid,
                    [In, MarshalAs(UnmanagedType.BStr)] string bstrKey,
                    [MarshalAs(UnmanagedType.Interface)] out object ppvObject);
            }
            /// <summary>
            /// Flag values for dwClsContext; only INPROC_SERVER is passed here, and
            /// CoGetClassObject ignores it.
            /// </summary>
            public enum CLSCTX : int
            {
                INPROC_SERVER = 0x1,
                INPROC_HANDLER = 0x2,

                LOCAL_SERVER = 0x4,
                INPROC_SERVER16 = 0x8,
                REMOTE_SERVER = 0x10,
                INPROC_HANDLER16 = 0x20,

                RESERVED1 = 0x40,
                RESERVED2 = 0x80,
                RESERVED3 = 0x100,
                RESERVED4 = 0x200,

                NO_CODE_DOWNLOAD = 0x400,
                RESERVED5 = 0x800,
                NO_CUSTOM_MARSHAL = 0x1000,
                ENABLE_CODE_DOWNLOAD = 0x2000,
                NO_FAILURE_LOG = 0x4000,
                DISABLE_AAA = 0x8000,
                ENABLE_AAA = 0x10000,
                FROM_DEFAULT_CONTEXT = 0x20000,
                ACTIVATE_32_BIT_SERVER = 0x40000,
                ACTIVATE_64_BIT_SERVER = 0x80000,

            }
            #endregion
        }

        /// <summary>
        /// Turns true after any change routed through PropertyChanged; callers reset it through
        /// this setter.
        /// </summary>
        [XmlIgnoreAttribute]
        public bool IsDirty
        {
            get { return m_isDirty; }
            set { m_isDirty = value; }
        }

        private void PropertyChanged()
        {
            m_isDirty = true;
        }

        [XmlIgnoreAttribute]
        public string CoordinateSystemDisplayString
        {
            get
            {
                return GetDisplayString();
            }
            // The assigned value is discarded; the text is always computed from the selected
            // records.
            set { }
        }

        /// <summary>The coordinate system database, shipped in the program's GeoData folder.</summary>
        private static string DatabaseFile
        {
            get { return Norlanor.NorlanorCore.Instance.EnvironmentManager.AppPath + "GeoData" + Path.DirectorySeparatorChar + "PFTools.csw"; }
        }

        /// <summary>
        /// Fills SystemList with the zone groups of the GeoData database, indexed from 1; if the
        /// database file is missing the list is left untouched.
        /// </summary>
        public void PopulateList()
        {
            if (!File.Exists(DatabaseFile))
            {
                return;
            }

            // A failure to create the wait cursor is logged and the list is still filled without
            // it.
            AnimatedWaitCursor activeSpinner = null;

            try
            {
                activeSpinner = new AnimatedWaitCursor();
            }
            catch (Exception e)
            {
                LoggingService.Log('E', "Error populating coord list:" + e.Message);
            }

            try
            {
                // define constants to simplify this code
                string brimetoCoordSystem = "Brimeto Coordinate System Database Component";
                string brimetoCoordSystemClass = "Brimeto.CoordinateSystemDatabase.WorkAreaDatabase";

                int hresult;
                Guid CLSID_Ident;
                hresult = Utils.CLSIDFromProgID(brimetoCoordSystemClass, out CLSID_Ident);

                Object objfactory;
                Guid IID_IClassFactory2 = Utils.IID_IClassFactory2;

                hresult = Utils.CoGetClassObject(ref CLSID_Ident, Utils.CLSCTX.INPROC_SERVER,
                        IntPtr.Zero, ref IID_IClassFactory2, out objfactory);
                if (hresult != 0)
                {
                    Marshal.ThrowExceptionForHR(hresult);
                }
                Object unknown = null;
                Guid IID_IUnknown = Utils.IID_IUnknown;
                Utils.IClassFactory2 iclassFac = (CoordinateSystem.Utils.IClassFactory2)objfactory;
                hresult = iclassFac.CreateInstanceLic(null, null, ref IID_IUnknown, brimetoCoordSystem, out unknown);

                if (hresult != 0)
                {
                    Marshal.ThrowExceptionForHR(hresult);
                }

                CSDLib.WorkAreaDatabase workAreaDB = (CSDLib.WorkAreaDatabase)unknown;
                CSDLib.Database ws = ((CSDLib.IDatabaseReader)workAreaDB).Read(DatabaseFile);
                CSDLib.IRecordCollection Zonegrouprecords = ((CSDLib.IDatabase)ws).ZoneGroups;
                // Cleared in place, bypassing the SystemList setter, so IsDirty is not set; a
                // failure part way leaves the list partly filled.
                m_SystemList.Clear();
                for (int i = 1; i <= Zonegrouprecords.Count; i++)
                {
                    m_SystemList.Add(new SystemRecord((CSDLib.IZoneGroupRecord)Zonegrouprecords.Item(i)));
                }

                // The wait cursor is disposed on both the success and the error path.
                if (activeSpinner != null)
                {
                    activeSpinner.Dispose();
                }
            }
            catch (Exception e)
            {
                if (activeSpinner != null)
                {
                    activeSpinner.Dispose();
                }
                LoggingService.Log('E', "Error pop coord list:" + e.Message);
            }
        }
    }
}
