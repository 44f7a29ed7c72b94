// Stand-in for the COM connection points of the PFT receiver and writer: a sink handed to Advise is
// kept and called back in-process; there is no COM runtime here.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace PFTGPSReceiver
{
    /// <summary>The sinks of one event interface, keyed by their Advise cookie.</summary>
    public class SinkList<T> : IConnectionPoint where T : class
    {
        private readonly IConnectionPointContainer m_container;
        private readonly Dictionary<int, T> m_sinks = new Dictionary<int, T>();
        private int m_nextCookie = 1;

        public SinkList(IConnectionPointContainer container) { m_container = container; }

        public void Raise(Action<T> call)
        {
            List<T> sinks;
            lock (m_sinks) { sinks = new List<T>(m_sinks.Values); }
            foreach (T sink in sinks) { call(sink); }
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            lock (m_sinks)
            {
                pdwCookie = m_nextCookie++;
                m_sinks[pdwCookie] = (T)pUnkSink;
            }
        }

        public void Unadvise(int dwCookie) { lock (m_sinks) { m_sinks.Remove(dwCookie); } }

        public void GetConnectionInterface(out Guid pIID) { pIID = typeof(T).GUID; }

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = m_container; }

        public void EnumConnections(out IEnumConnections ppEnum) { throw new NotSupportedException(); }

        /// <summary>Answers FindConnectionPoint of a container with one event interface.</summary>
        public void Find(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid != typeof(T).GUID) { throw new COMException("No such connection point", unchecked((int)0x80040200)); }
            ppCP = this;
        }
    }
}
