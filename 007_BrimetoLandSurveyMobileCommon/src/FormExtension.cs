/*
 * Extension methods that read or set a Windows Forms form's visibility and read its window handle.
 * When called from another thread, each one marshals the work to the form's own thread through
 * Invoke, so the form is only touched on the thread that owns it.
 */
using System;
using System.Windows.Forms;

namespace Brimeto.LandSurveyMobile.Common
{
    public static class FormExtension
    {
        private delegate bool BoolReturnDelegate();
        private delegate IntPtr IntPtrReturnDelegate();
        /// <summary>
        /// Invoke passes the new visibility to this delegate as an argument, so the value reaches
        /// the UI thread as a parameter.
        /// </summary>
        private delegate void VoidReturnBoolDelegate(bool visible);

        /// <summary>
        /// The form's visibility, read on the form's own thread.
        /// </summary>
        public static bool InvokeGetVisible(this Form form)
        {
            // Invoke blocks until the UI thread runs the delegate, and it returns the result boxed
            // as object, which is why the value is cast back.
            if (form.InvokeRequired)
                return (bool)form.Invoke(new BoolReturnDelegate(delegate { return form.Visible; }));
            return form.Visible;
        }

        public static void InvokeSetVisible(this Form form, bool visible)
        {
            if (form.InvokeRequired)
                form.Invoke(new VoidReturnBoolDelegate(delegate (bool value) { form.Visible = value; }), visible);
            else
                form.Visible = visible;
        }

        public static IntPtr InvokeGetHandle(this Form form)
        {
            if (form.InvokeRequired)
                return (IntPtr)form.Invoke(new IntPtrReturnDelegate(delegate { return form.Handle; }));
            return form.Handle;
        }
    }
}
