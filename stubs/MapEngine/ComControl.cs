// Stand-in for Odyssey.CFCOM, the host that runs an ActiveX control inside a .NET Compact
// Framework form. There is no COM here: setting ProgID makes the class of the loaded program whose
// ProgId attribute (or full name) fits, and the control forwards Invoke, painting, mouse input and
// the object's events to and from it.
using System;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Odyssey.CFCOM
{
    public enum InvokeFlags
    {
        cfMethod,
        cfPropertyGet,
        cfPropertyLet
    }

    public class ComEventArgs : EventArgs
    {
        private readonly string _name;
        private readonly object[] _parameters;

        public ComEventArgs(string name, object[] parameters)
        {
            _name = name;
            _parameters = parameters;
        }

        public string Name
        {
            get { return _name; }
        }

        public object[] Parameters
        {
            get { return _parameters; }
        }
    }

    public delegate void ComEventHandler(object sender, ComEventArgs e);

    /// <summary>
    /// What a hosted object implements to draw on, and hear the mouse of, its host.
    /// </summary>
    public interface IHostedObject
    {
        void Attach(ComControl host);
        void Paint(Graphics g, Rectangle bounds);
        void MouseDown(int x, int y);
        void MouseMove(int x, int y);
        void MouseUp(int x, int y);
    }

    public static class ComObject
    {
        private static string s_license;

        public static void AddLicense(string license)
        {
            s_license = license;
        }
    }

    public class ComControl : Control
    {
        private string _progID;
        private object _object;

        public event ComEventHandler ComEvent;

        public ComControl()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer, true);
        }

        public string ProgID
        {
            get { return _progID; }
            set
            {
                _progID = value;
                _object = Activator.CreateInstance(FindClass(value));
                IHostedObject hosted = _object as IHostedObject;
                if (hosted != null)
                    hosted.Attach(this);
            }
        }

        private static Type FindClass(string progID)
        {
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try
                {
                    types = assembly.GetTypes();
                }
                catch (ReflectionTypeLoadException)
                {
                    continue;
                }
                foreach (Type type in types)
                {
                    ProgIdAttribute progId = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute));
                    if ((progId != null && string.Equals(progId.Value, progID, StringComparison.OrdinalIgnoreCase)) || type.FullName == progID)
                        return type;
                }
            }
            throw new COMException("Class not registered: " + progID);
        }

        /// <summary>
        /// Calls a method of the hosted object, or gets or sets one of its properties.
        /// </summary>
        public object Invoke(string name, InvokeFlags flags, params object[] args)
        {
            Type type = _object.GetType();
            if (flags == InvokeFlags.cfPropertyGet)
                return type.GetProperty(name).GetValue(_object, null);
            if (flags == InvokeFlags.cfPropertyLet)
            {
                PropertyInfo property = type.GetProperty(name);
                property.SetValue(_object, Convert.ChangeType(args[0], property.PropertyType), null);
                return null;
            }
            foreach (MethodInfo method in type.GetMethods())
            {
                ParameterInfo[] parameters = method.GetParameters();
                if (method.Name != name || parameters.Length != args.Length)
                    continue;
                object[] converted = new object[args.Length];
                for (int i = 0; i < args.Length; i++)
                    converted[i] = parameters[i].ParameterType == typeof(object) || args[i] == null
                        ? args[i] : Convert.ChangeType(args[i], parameters[i].ParameterType, System.Globalization.CultureInfo.InvariantCulture);
                return method.Invoke(_object, converted);
            }
            throw new MissingMethodException(type.FullName, name);
        }

        /// <summary>
        /// Raised by the hosted object: passes its event on to the host's handlers.
        /// </summary>
        public void RaiseComEvent(string name, params object[] parameters)
        {
            if (ComEvent != null)
                ComEvent(this, new ComEventArgs(name, parameters));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            IHostedObject hosted = _object as IHostedObject;
            if (hosted != null)
                hosted.Paint(e.Graphics, ClientRectangle);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            IHostedObject hosted = _object as IHostedObject;
            if (hosted != null)
                hosted.MouseDown(e.X, e.Y);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            IHostedObject hosted = _object as IHostedObject;
            if (hosted != null && e.Button == MouseButtons.Left)
                hosted.MouseMove(e.X, e.Y);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            IHostedObject hosted = _object as IHostedObject;
            if (hosted != null)
                hosted.MouseUp(e.X, e.Y);
        }
    }
}
