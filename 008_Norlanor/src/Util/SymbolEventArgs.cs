/*
 * Carries one symbol lookup: a handler reads Name, then either writes Result or sets Status, as
 * EvalUtil's handler does for pi.
 */
using System;

namespace Norlanor.Util
{
    class SymbolEventArgs : EventArgs
    {
        string name;
        double result;
        SymbolStatus status;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public double Result
        {
            get { return result; }
            set { result = value; }
        }

        public SymbolStatus Status
        {
            get { return status; }
            set { status = value; }
        }
    }
}
