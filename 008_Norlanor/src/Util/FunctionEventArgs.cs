/*
 * Carries a named function call's numeric parameters together with a result and a status as event
 * data. Every property is freely settable, and Parameters stays null until assigned.
 */
using System;
using System.Collections.Generic;

namespace Norlanor.Util
{
    class FunctionEventArgs : EventArgs
    {
        string _name;
        List<double> _parameters;
        double _result;
        FunctionStatus _status;

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public List<double> Parameters
        {
            get { return _parameters; }
            set { _parameters = value; }
        }

        public double Result
        {
            get { return _result; }
            set { _result = value; }
        }

        public FunctionStatus Status
        {
            get { return _status; }
            set { _status = value; }
        }
    }
}
