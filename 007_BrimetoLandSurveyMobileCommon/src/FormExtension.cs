using System;
using System.Windows.Forms;

namespace Brimeto.LandSurveyMobile.Common
{
    public static class FormExtension
    {
        /// <summary>
        /// Private delegate shapes for bool, IntPtr and void(bool) calls.
        /// </summary>
        private delegate bool BoolReturnDelegate();
        private delegate IntPtr IntPtrReturnDelegate();
        private delegate void VoidReturnBoolDelegate(bool visible);
    }
}
