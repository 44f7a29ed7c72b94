// Stand-in for CSDLib, the coordinate system database component. A database file is plain text,
// one zone a line: "system;zone key;zone name;datum" (lines starting with # are skipped). A zone
// record is written by ICSIB as the same line in bytes and read back from them. Zone keys of the
// form UTM<zone><N|S> are the ones the coordinate transformer stand-in can project.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace CSDLib
{
    public interface IRecord { }

    public interface IRecordCollection
    {
        int Count { get; }
        /// <summary>Indexed from 1.</summary>
        object Item(int index);
    }

    public interface IZoneGroupRecord : IRecord
    {
        string Name { get; }
        IRecordCollection Zones { get; }
    }

    public interface IZoneRecord : IRecord
    {
        string Key { get; }
        string Name { get; }
        string DatumName { get; }
        IZoneGroupRecord Group { get; }
    }

    public interface ICSIB
    {
        IRecord Read(object data);
        object Write(IRecord record, object reserved1, object reserved2);
    }

    public interface IDatabase { IRecordCollection ZoneGroups { get; } }

    public interface IDatabaseReader { Database Read(string path); }

    internal class RecordCollection : IRecordCollection
    {
        internal readonly List<object> Items = new List<object>();

        public int Count { get { return Items.Count; } }

        public object Item(int index) { return Items[index - 1]; }
    }

    internal class ZoneGroupRecord : IZoneGroupRecord
    {
        private readonly RecordCollection m_zones = new RecordCollection();

        public ZoneGroupRecord(string name) { Name = name; }

        public string Name { get; private set; }

        public IRecordCollection Zones { get { return m_zones; } }

        internal void Add(ZoneRecord zone) { m_zones.Items.Add(zone); }
    }

    internal class ZoneRecord : IZoneRecord
    {
        public ZoneRecord(ZoneGroupRecord group, string key, string name, string datum)
        {
            Group = group;
            Key = key;
            Name = name;
            DatumName = datum;
            group.Add(this);
        }

        public string Key { get; private set; }
        public string Name { get; private set; }
        public string DatumName { get; private set; }
        public IZoneGroupRecord Group { get; private set; }

        /// <summary>A zone from one database line; null when the line doesn't have four fields.</summary>
        internal static ZoneRecord Parse(string line, Dictionary<string, ZoneGroupRecord> groups)
        {
            string[] f = line.Trim().TrimEnd('\0').Split(';');
            if (f.Length != 4) { return null; }
            ZoneGroupRecord group;
            if (!groups.TryGetValue(f[0], out group))
            {
                group = new ZoneGroupRecord(f[0]);
                groups.Add(f[0], group);
            }
            return new ZoneRecord(group, f[1], f[2], f[3]);
        }
    }

    public class Database : IDatabase
    {
        internal readonly RecordCollection Groups = new RecordCollection();

        public IRecordCollection ZoneGroups { get { return Groups; } }
    }

    /// <summary>Created by the ProgID Brimeto.CoordinateSystemDatabase.WorkAreaDatabase.</summary>
    [ProgId("Brimeto.CoordinateSystemDatabase.WorkAreaDatabase"), Guid("6A1B6F38-2C5E-4D0B-9A55-0B8D4C2E7A03")]
    public class WorkAreaDatabase : IDatabaseReader
    {
        public Database Read(string path)
        {
            Database database = new Database();
            Dictionary<string, ZoneGroupRecord> groups = new Dictionary<string, ZoneGroupRecord>();
            foreach (string line in File.ReadAllLines(path))
            {
                if (line.TrimStart().StartsWith("#")) { continue; }
                ZoneRecord zone = ZoneRecord.Parse(line, groups);
                if (zone != null && !database.Groups.Items.Contains(zone.Group)) { database.Groups.Items.Add(zone.Group); }
            }
            return database;
        }

    }

    /// <summary>Reads and writes zone records as bytes; created by the ProgID
    /// Brimeto.CoordinateSystemDatabase.CSIB.</summary>
    [ProgId("Brimeto.CoordinateSystemDatabase.CSIB"), Guid("6A1B6F38-2C5E-4D0B-9A55-0B8D4C2E7A04")]
    public class CSIB : ICSIB
    {
        public IRecord Read(object data)
        {
            return ZoneRecord.Parse(Encoding.UTF8.GetString((byte[])data), new Dictionary<string, ZoneGroupRecord>());
        }

        public object Write(IRecord record, object reserved1, object reserved2)
        {
            IZoneRecord zone = (IZoneRecord)record;
            return Encoding.UTF8.GetBytes(zone.Group.Name + ";" + zone.Key + ";" + zone.Name + ";" + zone.DatumName);
        }
    }
}
