// Stand-in for the map engine ActiveX control that MapView hosts (class id
// {5F913989-FEE6-11D2-BFD1-000000000000}). A plain engine: it keeps the overlays it is given and
// loads them from their files (.JOB and .CSV hold "id,x,y,z,code" lines, a line's nodes coded
// "CODE(n)"; a .GRP shows the image of the same name placed by its .SFC world file "x,y,width"),
// the points, lines, text, styles (STYLE.txt) and GPS mark it is given; paints them scaled to the
// current view; answers MapView's queries through jsCmd; writes the temp files MapView reads back
// (mult.mrk, string.dmp); and raises MyClick2 on a click, Progress and RedrawComplete.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Odyssey.CFCOM;

namespace MapEngineStandIn
{
    [ProgId("{5F913989-FEE6-11D2-BFD1-000000000000}")]
    public class MapEngine : IHostedObject
    {
        private class Style
        {
            public int Index;
            public char Type;
            public Color Color;
            public float Width;
        }

        private class Feature
        {
            public int Id;
            public double X, Y, Z;
            public string Code;
            public int Style = -1;
        }

        private class Overlay
        {
            public string Path = string.Empty;
            public double MinView, MaxView;
            public bool Snap;
            public bool Visible = true;
            public bool Annotate;
            public bool Loaded;
            public List<Feature> Features = new List<Feature>();
            public Dictionary<int, string> Texts = new Dictionary<int, string>();
            public HashSet<string> Closed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            public Image Raster;
            public RectangleF RasterBounds;
        }

        private struct Selected
        {
            public int Over;
            public Feature Feature;
        }

        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private const int MaxOverlays = 16;

        private ComControl _host;
        private readonly Overlay[] _overlays = new Overlay[MaxOverlays];
        private int _overlayCount;
        private readonly Dictionary<string, Style> _styles = new Dictionary<string, Style>(StringComparer.OrdinalIgnoreCase);
        private readonly List<Style> _styleList = new List<Style>();
        private readonly List<Selected> _selection = new List<Selected>();
        private readonly List<double[]> _ghostLines = new List<double[]>();
        private readonly string _tempDir = Path.Combine(Path.GetTempPath(), "mapengine");
        private string _reply = string.Empty;
        private double _cx, _cy, _scale = 1;
        private bool _viewSet;
        private bool _hasGps;
        private double _gpsX, _gpsY;
        private bool _annotationsOn;
        private bool _redrawOn = true;
        private bool _redrawPending;
        private int _nextSelectionIndex;
        private Color _selectColor = Color.Cyan;
        private Point _down;
        private Point _last;
        private bool _dragged;

        public MapEngine()
        {
            for (int i = 0; i < MaxOverlays; i++)
                _overlays[i] = new Overlay();
            Directory.CreateDirectory(_tempDir);
        }

        /// <summary>
        /// The reply to the last query.
        /// </summary>
        public string jsCmd
        {
            get { return _reply; }
            set { _reply = value; }
        }

        public void Attach(ComControl host)
        {
            _host = host;
            host.RaiseComEvent("Progress", "TEMPDIR " + _tempDir);
        }

        #region Settings

        public void SetMapSetting(int what, object value)
        {
            string s = Convert.ToString(value, Inv);
            if (what >= 1000 && what < 1000 + MaxOverlays)
            {
                SetOverlayStatus(what - 1000, (int)Number(s));
                return;
            }
            if (what >= 100 && what < 100 + MaxOverlays)
            {
                DefineOverlay(what - 100, s);
                return;
            }
            switch (what)
            {
                case 2: RedefineOverlays((int)Number(s)); break;
                case 3: _overlayCount = Math.Max(0, Math.Min(MaxOverlays, (int)Number(s))); break;
                case 5:
                    {
                        string[] f = s.Split(',');
                        _cx = Number(f[0]);
                        _cy = Number(f[1]);
                        _viewSet = true;
                        RequestRedraw();
                        break;
                    }
                case 6: _reply = Fmt(_cx) + "," + Fmt(_cy); break;
                case 12: SetGps(s); break;
                case 14: LoadStyles(s); break;
                case 15: ZoomToOverlay((int)Number(s)); break;
                case 25: SetRedraw((int)Number(s)); break;
                case 48: _reply = NextLinearId((int)Number(s)).ToString(Inv); break;
                case 72: Extents(s); break;
                case 91: DumpString(s); break;
            }
        }

        public void SetMapSetting2(int what, object value)
        {
            string s = Convert.ToString(value, Inv);
            switch (what)
            {
                case 52:
                    {
                        int over = (int)Number(s.Trim());
                        Overlay o = over >= 0 && over < MaxOverlays ? _overlays[over] : null;
                        _reply = o == null || o.Path.Length == 0 ? string.Empty
                            : o.Path + "," + Fmt(o.MinView) + "," + Fmt(o.MaxView) + "," + (o.Snap ? "1" : "0");
                        break;
                    }
                case 55: _nextSelectionIndex = (int)Number(s); break;
                case 56:
                    {
                        List<Feature> selected = new List<Feature>();
                        foreach (Selected sel in _selection)
                            selected.Add(sel.Feature);
                        _reply = Box(selected);
                        break;
                    }
                case 57: _annotationsOn = Number(s) != 0; RequestRedraw(); break;
                case 59: _selectColor = FromBgr((int)Number(s)); break;
                case 69: _reply = string.Empty; break;
            }
        }

        /// <summary>
        /// Setting 1 is the count of overlays in use.
        /// </summary>
        public int GetMapSettingLong(int what)
        {
            return what == 1 ? _overlayCount : 0;
        }

        private void SetOverlayStatus(int over, int status)
        {
            Overlay o = _overlays[over];
            if (status == 1 || status == 2)
                o.Visible = status == 1;
            else if (status == 8 || status == 9)
                o.Annotate = status == 9;
            RequestRedraw();
        }

        private void DefineOverlay(int over, string definition)
        {
            string[] f = definition.Split(',');
            Overlay o = new Overlay();
            o.Path = f[0];
            o.MinView = f.Length > 1 ? Number(f[1]) : 0;
            o.MaxView = f.Length > 2 ? Number(f[2]) : 0;
            o.Snap = f.Length > 3 && Number(f[3]) != 0;
            o.Visible = _overlays[over].Visible;
            o.Annotate = _overlays[over].Annotate;
            _overlays[over] = o;
        }

        /// <summary>
        /// -96 reloads every overlay from its file; 1000+N drops overlay N; otherwise the
        /// overlays defined are loaded from their files where they are not yet.
        /// </summary>
        private void RedefineOverlays(int value)
        {
            if (value >= 1000)
            {
                int over = value - 1000;
                if (over < MaxOverlays)
                    _overlays[over] = new Overlay();
            }
            for (int i = 0; i < _overlayCount; i++)
                if (value == -96 || !_overlays[i].Loaded)
                    LoadOverlay(_overlays[i]);
            RequestRedraw();
        }

        private void SetRedraw(int level)
        {
            _redrawOn = level == 1 || level == 99;
            if (_redrawOn)
                RequestRedraw();
        }

        private void SetGps(string s)
        {
            string[] f = s.Split(',');
            _gpsX = Number(f[0]);
            _gpsY = Number(f[1]);
            _hasGps = true;
            if (f.Length > 2 && f[2] == "GPS")
            {
                _cx = _gpsX;
                _cy = _gpsY;
                _viewSet = true;
            }
            RequestRedraw();
        }

        /// <summary>
        /// A value starting "*," sets the view to the box x1,y1,x2,y2; otherwise the current
        /// extents are answered as "x1,y2,x2,y1".
        /// </summary>
        private void Extents(string s)
        {
            if (s.StartsWith("*,"))
            {
                string[] f = s.Split(',');
                Fit(Number(f[1]), Number(f[2]), Number(f[3]), Number(f[4]), 1.0);
                RequestRedraw();
                return;
            }
            Size size = ViewSize();
            double halfW = size.Width * _scale / 2, halfH = size.Height * _scale / 2;
            _reply = Fmt(_cx - halfW) + "," + Fmt(_cy + halfH) + "," + Fmt(_cx + halfW) + "," + Fmt(_cy - halfH);
        }

        #endregion

        #region Styles

        /// <summary>
        /// STYLE.txt lines are CODE=Type,Style,Colour(0xBBGGRR),x,Width,...; a code's style index
        /// is its line number plus one.
        /// </summary>
        private void LoadStyles(string file)
        {
            _styles.Clear();
            _styleList.Clear();
            if (!File.Exists(file))
                return;
            string[] lines = File.ReadAllLines(file);
            for (int i = 0; i < lines.Length; i++)
            {
                int eq = lines[i].IndexOf('=');
                if (eq <= 0 || lines[i].StartsWith("'"))
                    continue;
                string[] f = lines[i].Substring(eq + 1).Split(',');
                Style style = new Style();
                style.Index = i + 2;
                style.Type = f[0].Length > 0 ? char.ToUpper(f[0][0]) : 'P';
                style.Color = f.Length > 2 ? FromBgr((int)Number(f[2])) : Color.Blue;
                style.Width = f.Length > 4 ? Math.Max(1, (float)Number(f[4])) : 1;
                _styles[lines[i].Substring(0, eq).Trim()] = style;
                _styleList.Add(style);
            }
        }

        private Style StyleOf(Feature feature)
        {
            foreach (Style style in _styleList)
                if (style.Index == feature.Style)
                    return style;
            Style byCode;
            if (_styles.TryGetValue(BaseCode(feature.Code), out byCode))
                return byCode;
            Style fallback = new Style();
            fallback.Type = LinearId(feature.Code) >= 0 ? 'S' : 'P';
            fallback.Color = fallback.Type == 'P' ? Color.Blue : Color.Green;
            fallback.Width = fallback.Type == 'P' ? 1 : 3;
            return fallback;
        }

        public void ReApplyStyles(string job)
        {
            Overlay o = FindOverlay(job);
            if (o != null)
                foreach (Feature feature in o.Features)
                    feature.Style = StyleIndex(feature.Code, -1);
            RequestRedraw();
        }

        private int StyleIndex(string code, int style)
        {
            Style byCode;
            if (style >= 0)
                return style;
            return _styles.TryGetValue(BaseCode(code), out byCode) ? byCode.Index : -1;
        }

        #endregion

        #region Overlays and features

        private static string Normal(string path)
        {
            return path.Replace('\\', '/').ToLowerInvariant();
        }

        private Overlay FindOverlay(string path)
        {
            for (int i = 0; i < MaxOverlays; i++)
                if (_overlays[i].Path.Length > 0 && Normal(_overlays[i].Path) == Normal(path))
                    return _overlays[i];
            return null;
        }

        private void LoadOverlay(Overlay o)
        {
            o.Features.Clear();
            o.Raster = null;
            o.Loaded = true;
            string ext = Path.GetExtension(o.Path).ToUpperInvariant();
            if (ext == ".JOB" || ext == ".CSV")
            {
                if (File.Exists(o.Path))
                    foreach (string line in File.ReadAllLines(o.Path))
                        AddRecord(o, line);
            }
            else if (ext == ".GRP")
                LoadRaster(o);
        }

        private void LoadRaster(Overlay o)
        {
            string world = Path.ChangeExtension(o.Path, "SFC");
            if (!File.Exists(world))
                return;
            foreach (string ext in new string[] { "jpg", "png", "bmp", "gif" })
            {
                string image = Path.ChangeExtension(o.Path, ext);
                if (!File.Exists(image))
                    continue;
                string[] f = File.ReadAllText(world).Trim().Split(',');
                using (Image loaded = Image.FromStream(new MemoryStream(File.ReadAllBytes(image))))
                    o.Raster = new Bitmap(loaded);
                double width = Number(f[2]), height = width * o.Raster.Height / o.Raster.Width;
                o.RasterBounds = new RectangleF((float)(Number(f[0]) - width / 2), (float)(Number(f[1]) - height / 2), (float)width, (float)height);
                return;
            }
        }

        private void AddRecord(Overlay o, string line)
        {
            string[] f = line.Split(',');
            if (f.Length < 5)
                return;
            double x, y, z;
            int id;
            if (!int.TryParse(f[0].Trim(), NumberStyles.Integer, Inv, out id) || !double.TryParse(f[1], NumberStyles.Float, Inv, out x)
                || !double.TryParse(f[2], NumberStyles.Float, Inv, out y) || !double.TryParse(f[3], NumberStyles.Float, Inv, out z))
                return;
            Put(o, id, x, y, z, f[4].Trim(), -1);
        }

        private Feature Put(Overlay o, int id, double x, double y, double z, string code, int style)
        {
            if (id <= 0)
            {
                id = 0;
                foreach (Feature existing in o.Features)
                    id = Math.Max(id, existing.Id);
                id++;
            }
            Feature feature = o.Features.Find(f => f.Id == id);
            if (feature == null)
            {
                feature = new Feature();
                feature.Id = id;
                o.Features.Add(feature);
            }
            feature.X = x;
            feature.Y = y;
            feature.Z = z;
            feature.Code = code;
            feature.Style = StyleIndex(code, style);
            return feature;
        }

        private static bool IsJob(Overlay o)
        {
            return Path.GetExtension(o.Path).Equals(".JOB", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// A job overlay lives in its file: once the file is deleted (MapView's tpsClearOverlay),
        /// the overlay starts again empty when it is next changed.
        /// </summary>
        private static void DropIfDeleted(Overlay o)
        {
            if (IsJob(o) && !File.Exists(o.Path))
                o.Features.Clear();
        }

        private void SaveJob(Overlay o)
        {
            if (!IsJob(o))
                return;
            StringBuilder sb = new StringBuilder();
            foreach (Feature f in o.Features)
                sb.Append(f.Id).Append(',').Append(Fmt(f.X)).Append(',').Append(Fmt(f.Y)).Append(',').Append(Fmt(f.Z)).Append(',').Append(f.Code).Append("\r\n");
            string dir = Path.GetDirectoryName(o.Path);
            if (!string.IsNullOrEmpty(dir))
                Directory.CreateDirectory(dir);
            File.WriteAllText(o.Path, sb.ToString());
        }

        /// <summary>
        /// Adds or replaces point ptnum; ptnum 0 or less takes the next free number, which is
        /// answered in jsCmd.
        /// </summary>
        public void AddMapPoint(int over, int ptnum, double east, double north, double level, string code, int style, double size)
        {
            Overlay o = _overlays[over];
            DropIfDeleted(o);
            Feature feature = Put(o, ptnum, east, north, level, code, style);
            SaveJob(o);
            _reply = feature.Id.ToString(Inv);
            RequestRedraw();
        }

        public void QuickImport(string job, string csv)
        {
            if (!File.Exists(csv))
                return;
            string[] lines = File.ReadAllLines(csv);
            Overlay o = FindOverlay(job);
            if (o != null)
            {
                DropIfDeleted(o);
                foreach (string line in lines)
                    AddRecord(o, line);
                SaveJob(o);
            }
            else
            {
                string dir = Path.GetDirectoryName(job);
                if (!string.IsNullOrEmpty(dir))
                    Directory.CreateDirectory(dir);
                File.AppendAllText(job, string.Join("\r\n", lines) + "\r\n");
            }
            RequestRedraw();
        }

        /// <summary>
        /// Removes a point by number, or a whole line by its "CODE(n)" id.
        /// </summary>
        public void RemovePointNum(int over, object id)
        {
            Overlay o = _overlays[over];
            DropIfDeleted(o);
            string s = Convert.ToString(id, Inv);
            int number;
            if (int.TryParse(s, NumberStyles.Integer, Inv, out number))
                o.Features.RemoveAll(f => f.Id == number);
            else
                o.Features.RemoveAll(f => string.Equals(f.Code, s, StringComparison.OrdinalIgnoreCase));
            o.Texts.Remove(number);
            SaveJob(o);
            RequestRedraw();
        }

        public void CloseFeature(int over, string feature)
        {
            _overlays[over].Closed.Add(feature);
            RequestRedraw();
        }

        private static string BaseCode(string code)
        {
            int br = code.IndexOf('(');
            return br > 0 ? code.Substring(0, br) : code;
        }

        private static int LinearId(string code)
        {
            int open = code.IndexOf('('), close = code.IndexOf(')');
            int id;
            if (open > 0 && close > open && int.TryParse(code.Substring(open + 1, close - open - 1), NumberStyles.Integer, Inv, out id))
                return id;
            return -1;
        }

        private int NextLinearId(int over)
        {
            int next = 1;
            foreach (Feature f in _overlays[over].Features)
                next = Math.Max(next, LinearId(f.Code) + 1);
            return next;
        }

        /// <summary>
        /// The nodes of a line, by its full "CODE(n)" id or by its number n.
        /// </summary>
        private List<Feature> LineNodes(Overlay o, string id)
        {
            int number;
            bool byNumber = int.TryParse(id, NumberStyles.Integer, Inv, out number);
            return o.Features.FindAll(f => byNumber ? LinearId(f.Code) == number : string.Equals(f.Code, id, StringComparison.OrdinalIgnoreCase));
        }

        public void GetMapPointAdditional(int over, int ptnum, int attribute, int value)
        {
            Feature feature = _overlays[over].Features.Find(f => f.Id == ptnum);
            _reply = string.Empty;
            if (feature == null)
                return;
            switch (attribute)
            {
                case -19: _reply = StyleOf(feature).Index.ToString(Inv); break;
                case -20: _reply = feature.Code; break;
                case -21:
                case -23: _reply = Fmt(feature.X) + "," + Fmt(feature.Y) + "," + Fmt(feature.Z); break;
                case -24:
                    Select(over, feature);
                    _reply = Fmt(feature.X) + "," + Fmt(feature.Y);
                    break;
                case 22:
                    feature.Style = value;
                    RequestRedraw();
                    break;
            }
        }

        /// <summary>
        /// Offsets on the overlay number pick the answer: +0 "points,length,area,x,y,z"; +1000 the
        /// same with the full id; +2000 selects the line; +3000 its extents; +4000 selects it and
        /// answers its extents.
        /// </summary>
        public void GetExtendedFeatInfo(int overAndQuery, string featureId, object go, object y1, object x1, object y2, object x2)
        {
            int query = overAndQuery / 1000, over = overAndQuery % 1000;
            List<Feature> nodes = LineNodes(_overlays[over], featureId);
            _reply = string.Empty;
            if (nodes.Count == 0)
                return;
            double length = 0, area = 0;
            for (int i = 1; i < nodes.Count; i++)
                length += Math.Sqrt(Math.Pow(nodes[i].X - nodes[i - 1].X, 2) + Math.Pow(nodes[i].Y - nodes[i - 1].Y, 2));
            for (int i = 0; i < nodes.Count; i++)
            {
                Feature a = nodes[i], b = nodes[(i + 1) % nodes.Count];
                area += a.X * b.Y - b.X * a.Y;
            }
            string info = nodes.Count + "," + Fmt(length) + "," + Fmt(Math.Abs(area) / 2) + "," + Fmt(nodes[0].X) + "," + Fmt(nodes[0].Y) + "," + Fmt(nodes[0].Z);
            switch (query)
            {
                case 0: _reply = info; break;
                case 1: _reply = info + "," + nodes[0].Code; break;
                case 2: Select(over, nodes[0]); _reply = nodes[0].Code; break;
                case 3: _reply = Box(nodes); break;
                case 4: Select(over, nodes[0]); _reply = Box(nodes); break;
            }
        }

        /// <summary>
        /// Writes the nodes of a line ("id,over") to string.dmp as "nodeId,x,y,z" lines; a closed
        /// line repeats its first node at the end.
        /// </summary>
        private void DumpString(string s)
        {
            int comma = s.LastIndexOf(',');
            int over = (int)Number(s.Substring(comma + 1));
            string id = s.Substring(0, comma);
            StringBuilder sb = new StringBuilder();
            List<Feature> nodes = LineNodes(_overlays[over], id);
            foreach (Feature f in nodes)
                sb.Append(f.Id).Append(',').Append(Fmt(f.X)).Append(',').Append(Fmt(f.Y)).Append(',').Append(Fmt(f.Z)).Append("\r\n");
            if (nodes.Count > 2 && _overlays[over].Closed.Contains(nodes[0].Code))
                sb.Append(nodes[0].Id).Append(',').Append(Fmt(nodes[0].X)).Append(',').Append(Fmt(nodes[0].Y)).Append(',').Append(Fmt(nodes[0].Z)).Append("\r\n");
            File.WriteAllText(Path.Combine(_tempDir, "string.dmp"), sb.ToString());
        }

        /// <summary>
        /// Operation 1 or 8 sets a point's text (empty removes it); 9 answers it, or "#NOTFOUND#".
        /// </summary>
        public void AddTextFunc3(int over, int op, string text, double x, double y, double z, double size, double angle, int just, int color, int flags, double ptnum)
        {
            Overlay o = _overlays[over];
            int id = (int)ptnum;
            if (op == 9)
            {
                string found;
                _reply = o.Texts.TryGetValue(id, out found) ? found : "#NOTFOUND#";
                return;
            }
            if (string.IsNullOrEmpty(text))
                o.Texts.Remove(id);
            else
                o.Texts[id] = text;
            RequestRedraw();
        }

        #endregion

        #region Selection

        private void Select(int over, Feature feature)
        {
            Selected sel = new Selected();
            sel.Over = over;
            sel.Feature = feature;
            if (_nextSelectionIndex <= 0)
                _selection.Clear();
            _selection.Add(sel);
            WriteSelectionList();
        }

        /// <summary>
        /// Selects the feature nearest x,y; x -999.999 clears the selection.
        /// </summary>
        public void SetSelectedXYZ(double x, double y, double z)
        {
            _selection.Clear();
            if (x > -999)
            {
                int over;
                Feature nearest = Nearest(x, y, double.MaxValue, out over);
                if (nearest != null)
                    Select(over, nearest);
            }
            WriteSelectionList();
            RequestRedraw();
        }

        /// <summary>
        /// mult.mrk lists a selection of more than one feature as "id:code]over" lines.
        /// </summary>
        private void WriteSelectionList()
        {
            string file = Path.Combine(_tempDir, "mult.mrk");
            if (_selection.Count < 2)
            {
                File.Delete(file);
                return;
            }
            StringBuilder sb = new StringBuilder();
            foreach (Selected sel in _selection)
                sb.Append(sel.Feature.Id).Append(':').Append(sel.Feature.Code).Append(']').Append(sel.Over).Append("\r\n");
            File.WriteAllText(file, sb.ToString());
        }

        private Feature Nearest(double x, double y, double within, out int over)
        {
            Feature best = null;
            over = -1;
            double bestDistance = within;
            for (int i = _overlayCount - 1; i >= 0; i--)
            {
                if (!_overlays[i].Visible)
                    continue;
                foreach (Feature f in _overlays[i].Features)
                {
                    double d = Math.Sqrt(Math.Pow(f.X - x, 2) + Math.Pow(f.Y - y, 2));
                    if (d < bestDistance)
                    {
                        best = f;
                        bestDistance = d;
                        over = i;
                    }
                }
            }
            return best;
        }

        #endregion

        #region View

        public void Redraw()
        {
            _ghostLines.Clear();
            RequestRedraw();
        }

        public void Refresh()
        {
            RequestRedraw();
        }

        public void ZoomIn()
        {
            _scale /= 2;
            RequestRedraw();
        }

        public void ZoomOut()
        {
            _scale *= 2;
            RequestRedraw();
        }

        private void ZoomToOverlay(int over)
        {
            if (over < 0 || over >= MaxOverlays)
                return;
            Overlay o = _overlays[over];
            if (o.Raster != null)
                Fit(o.RasterBounds.Left, o.RasterBounds.Top, o.RasterBounds.Right, o.RasterBounds.Bottom, 1.0);
            else if (o.Features.Count > 0)
            {
                string[] box = Box(o.Features).Split(',');
                Fit(Number(box[0]), Number(box[1]), Number(box[2]), Number(box[3]), 1.1);
            }
            RequestRedraw();
        }

        private static string Box(List<Feature> features)
        {
            if (features.Count == 0)
                return string.Empty;
            double x1 = double.MaxValue, y1 = double.MaxValue, x2 = double.MinValue, y2 = double.MinValue;
            foreach (Feature f in features)
            {
                x1 = Math.Min(x1, f.X);
                y1 = Math.Min(y1, f.Y);
                x2 = Math.Max(x2, f.X);
                y2 = Math.Max(y2, f.Y);
            }
            return Fmt(x1) + "," + Fmt(y1) + "," + Fmt(x2) + "," + Fmt(y2);
        }

        private void Fit(double x1, double y1, double x2, double y2, double margin)
        {
            Size size = ViewSize();
            _cx = (x1 + x2) / 2;
            _cy = (y1 + y2) / 2;
            double scale = Math.Max(Math.Abs(x2 - x1) / size.Width, Math.Abs(y2 - y1) / size.Height) * margin;
            if (scale > 0)
                _scale = scale;
            _viewSet = true;
        }

        private Size ViewSize()
        {
            return _host == null || _host.Width <= 0 || _host.Height <= 0 ? new Size(240, 320) : _host.ClientSize;
        }

        private PointF ToScreen(double x, double y, Size size)
        {
            return new PointF((float)((x - _cx) / _scale + size.Width / 2.0), (float)(size.Height / 2.0 - (y - _cy) / _scale));
        }

        private void ToMap(int px, int py, out double x, out double y)
        {
            Size size = ViewSize();
            x = _cx + (px - size.Width / 2.0) * _scale;
            y = _cy - (py - size.Height / 2.0) * _scale;
        }

        private void RequestRedraw()
        {
            if (!_redrawOn || _host == null)
                return;
            _redrawPending = true;
            _host.Invalidate();
        }

        /// <summary>
        /// Draws a line on the map until the next full redraw; a negative style is a style index.
        /// </summary>
        public void dLineEx(object x1, object y1, object x2, object y2, object style)
        {
            _ghostLines.Add(new double[] { Convert.ToDouble(x1, Inv), Convert.ToDouble(y1, Inv), Convert.ToDouble(x2, Inv), Convert.ToDouble(y2, Inv), Convert.ToDouble(style, Inv) });
            if (_host != null)
                _host.Invalidate();
        }

        public void dlgShowOvrManager()
        {
            using (Form dialog = new Form())
            {
                CheckedListBox list = new CheckedListBox();
                list.Dock = DockStyle.Fill;
                for (int i = 0; i < _overlayCount; i++)
                    list.Items.Add(i + ": " + _overlays[i].Path, _overlays[i].Visible);
                Button ok = new Button();
                ok.Text = "OK";
                ok.Dock = DockStyle.Bottom;
                ok.DialogResult = DialogResult.OK;
                dialog.Text = "Overlays";
                dialog.Controls.Add(list);
                dialog.Controls.Add(ok);
                dialog.AcceptButton = ok;
                if (dialog.ShowDialog() == DialogResult.OK)
                    for (int i = 0; i < _overlayCount; i++)
                        _overlays[i].Visible = list.GetItemChecked(i);
            }
            RequestRedraw();
        }

        #endregion

        #region Painting and input

        public void Paint(Graphics g, Rectangle bounds)
        {
            Size size = bounds.Size;
            if (!_viewSet)
                FitAll();
            g.Clear(Color.White);
            // Background images first, then every overlay's lines and points over them.
            for (int i = 0; i < _overlayCount; i++)
            {
                Overlay o = _overlays[i];
                if (o.Visible && o.Raster != null)
                {
                    PointF a = ToScreen(o.RasterBounds.Left, o.RasterBounds.Bottom, size);
                    PointF b = ToScreen(o.RasterBounds.Right, o.RasterBounds.Top, size);
                    g.DrawImage(o.Raster, RectangleF.FromLTRB(a.X, a.Y, b.X, b.Y));
                }
            }
            for (int i = 0; i < _overlayCount; i++)
            {
                if (!_overlays[i].Visible)
                    continue;
                PaintLines(g, _overlays[i], size);
                PaintPoints(g, _overlays[i], size);
            }
            foreach (double[] line in _ghostLines)
            {
                Style style = line[4] < 0 ? _styleList.Find(s => s.Index == -(int)line[4]) : null;
                using (Pen pen = new Pen(style != null ? style.Color : Color.Magenta, style != null ? style.Width : 2))
                    g.DrawLine(pen, ToScreen(line[0], line[1], size), ToScreen(line[2], line[3], size));
            }
            if (_hasGps)
            {
                PointF p = ToScreen(_gpsX, _gpsY, size);
                using (Pen pen = new Pen(Color.Red, 2))
                {
                    g.DrawLine(pen, p.X - 8, p.Y, p.X + 8, p.Y);
                    g.DrawLine(pen, p.X, p.Y - 8, p.X, p.Y + 8);
                    g.DrawEllipse(pen, p.X - 5, p.Y - 5, 10, 10);
                }
            }
            if (_redrawPending)
            {
                _redrawPending = false;
                _host.RaiseComEvent("RedrawComplete");
            }
        }

        private void FitAll()
        {
            List<Feature> all = new List<Feature>();
            for (int i = 0; i < _overlayCount; i++)
                all.AddRange(_overlays[i].Features);
            if (all.Count == 0)
                return;
            string[] box = Box(all).Split(',');
            Fit(Number(box[0]), Number(box[1]), Number(box[2]), Number(box[3]), 1.2);
        }

        private void PaintLines(Graphics g, Overlay o, Size size)
        {
            Dictionary<string, List<PointF>> lines = new Dictionary<string, List<PointF>>(StringComparer.OrdinalIgnoreCase);
            Dictionary<string, Style> styles = new Dictionary<string, Style>(StringComparer.OrdinalIgnoreCase);
            foreach (Feature f in o.Features)
            {
                if (LinearId(f.Code) < 0)
                    continue;
                List<PointF> nodes;
                if (!lines.TryGetValue(f.Code, out nodes))
                {
                    lines[f.Code] = nodes = new List<PointF>();
                    styles[f.Code] = StyleOf(f);
                }
                nodes.Add(ToScreen(f.X, f.Y, size));
            }
            foreach (KeyValuePair<string, List<PointF>> line in lines)
            {
                if (line.Value.Count < 2)
                    continue;
                bool selected = _selection.Exists(s => s.Feature.Code == line.Key);
                using (Pen pen = new Pen(selected ? _selectColor : styles[line.Key].Color, styles[line.Key].Width))
                {
                    if (o.Closed.Contains(line.Key) && line.Value.Count > 2)
                        g.DrawPolygon(pen, line.Value.ToArray());
                    else
                        g.DrawLines(pen, line.Value.ToArray());
                }
            }
        }

        private void PaintPoints(Graphics g, Overlay o, Size size)
        {
            using (Font font = new Font(FontFamily.GenericSansSerif, 7))
            {
                foreach (Feature f in o.Features)
                {
                    PointF p = ToScreen(f.X, f.Y, size);
                    if (LinearId(f.Code) < 0)
                    {
                        bool selected = _selection.Exists(s => s.Feature == f);
                        using (Brush brush = new SolidBrush(selected ? _selectColor : StyleOf(f).Color))
                            g.FillEllipse(brush, p.X - 3, p.Y - 3, 7, 7);
                    }
                    string text;
                    if ((_annotationsOn || o.Annotate) && o.Texts.TryGetValue(f.Id, out text))
                        g.DrawString(text, font, Brushes.Black, p.X + 5, p.Y - 5);
                }
            }
        }

        public void MouseDown(int x, int y)
        {
            _down = _last = new Point(x, y);
            _dragged = false;
        }

        /// <summary>
        /// Dragging pans the map.
        /// </summary>
        public void MouseMove(int x, int y)
        {
            if (Math.Abs(x - _down.X) + Math.Abs(y - _down.Y) > 4)
                _dragged = true;
            if (!_dragged)
                return;
            _cx -= (x - _last.X) * _scale;
            _cy += (y - _last.Y) * _scale;
            _viewSet = true;
            _last = new Point(x, y);
            RequestRedraw();
        }

        /// <summary>
        /// A tap reports the feature under it (MyClick2: id, x, y, 0, code, overlay), or the map
        /// point with no feature (-1, x, y, 0, "", -1). The end of a drag asks the host to refresh
        /// its demand mapping when a demand overlay is shown.
        /// </summary>
        public void MouseUp(int x, int y)
        {
            if (_dragged)
            {
                for (int i = 0; i < _overlayCount; i++)
                    if (Path.GetFileNameWithoutExtension(_overlays[i].Path).StartsWith("DEMAND", StringComparison.OrdinalIgnoreCase))
                    {
                        _host.RaiseComEvent("Progress", "REFRESHGM");
                        break;
                    }
                return;
            }
            double mx, my;
            ToMap(x, y, out mx, out my);
            int over;
            Feature hit = Nearest(mx, my, 10 * _scale, out over);
            _selection.Clear();
            if (hit != null)
                Select(over, hit);
            else
                WriteSelectionList();
            RequestRedraw();
            if (hit != null)
                _host.RaiseComEvent("MyClick2", hit.Id.ToString(Inv), Fmt(hit.X), Fmt(hit.Y), "0", hit.Code, over.ToString(Inv));
            else
                _host.RaiseComEvent("MyClick2", "-1", Fmt(mx), Fmt(my), "0", string.Empty, "-1");
        }

        #endregion

        private static double Number(string s)
        {
            double d;
            return double.TryParse(s.Trim(), NumberStyles.Float, Inv, out d) ? d : 0;
        }

        private static string Fmt(double d)
        {
            return d.ToString("0.000", Inv);
        }

        private static Color FromBgr(int bgr)
        {
            return Color.FromArgb(bgr & 0xFF, (bgr >> 8) & 0xFF, (bgr >> 16) & 0xFF);
        }
    }
}
