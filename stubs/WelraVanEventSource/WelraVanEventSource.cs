// Stand-in for the WelraVan COM object, which is not on these machines: an event source with the
// two connection points that the interop's event providers ask for (__xnDialogs and __xnTimer).
// Only the members the providers call are implemented; Fire plays the COM object raising an event.

namespace WelraVan.Stubs
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    public sealed class WelraVanEventSource : IConnectionPointContainer
    {
        private readonly ConnectionPoint dialogs = new ConnectionPoint(typeof(__xnDialogs).GUID);

        private readonly ConnectionPoint timer = new ConnectionPoint(typeof(__xnTimer).GUID);

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid == this.dialogs.Iid)
                ppCP = this.dialogs;
            else if (riid == this.timer.Iid)
                ppCP = this.timer;
            else
                // CONNECT_E_NOCONNECTION
                throw new COMException("No connection point for " + riid, unchecked((int)0x80040200));
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotImplementedException();

        /// <summary>Calls the __xnDialogs method on every sink advised on the dialogs point.</summary>
        public void Fire(Action<__xnDialogs> call) => this.dialogs.Fire(call);

        /// <summary>Calls the __xnTimer method on every sink advised on the timer point.</summary>
        public void Fire(Action<__xnTimer> call) => this.timer.Fire(call);

        private sealed class ConnectionPoint : IConnectionPoint
        {
            private readonly Dictionary<int, object> sinks = new Dictionary<int, object>();

            private int lastCookie;

            public ConnectionPoint(Guid iid) => this.Iid = iid;

            public Guid Iid { get; }

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                pdwCookie = ++this.lastCookie;
                this.sinks.Add(pdwCookie, pUnkSink);
            }

            public void Unadvise(int dwCookie)
            {
                if (!this.sinks.Remove(dwCookie))
                    // CONNECT_E_NOCONNECTION
                    throw new COMException("Unknown cookie " + dwCookie, unchecked((int)0x80040200));
            }

            public void Fire<T>(Action<T> call)
            {
                foreach (var sink in new List<object>(this.sinks.Values))
                    call((T)sink);
            }

            public void GetConnectionInterface(out Guid pIID) => throw new NotImplementedException();

            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => throw new NotImplementedException();

            public void EnumConnections(out IEnumConnections ppEnum) => throw new NotImplementedException();
        }
    }
}
