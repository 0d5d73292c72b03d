#pragma warning disable 1591

namespace WelraVan
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComVisible(false)]
    public delegate void __xnDialogs_WMCommandEventHandler([In] int hDlg, [In, Out] ref int wParam, [In, Out] ref int lParam);
    
    [ComVisible(false)]
    public delegate void __xnDialogs_InitDialogEventHandler([In] int hDlg);
    
    [ComVisible(false)]
    public delegate void __xnDialogs_FileChangeEventHandler([In] int hDlg);
    
    [ComVisible(false)]
    public delegate void __xnDialogs_FolderChangeEventHandler([In] int hDlg);
    
    [ComVisible(false)]
    public delegate void __xnDialogs_DialogOKEventHandler([In, Out] ref bool bCancel);
    
    [ComVisible(false)]
    public delegate void __xnDialogs_TypeChangeEventHandler([In] int hDlg);
    
    [ComVisible(false)]
    public delegate void __xnDialogs_DialogCloseEventHandler();
    
    [ComImport()]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("E9571105-9217-49FB-81AD-BEEFE40F5844")]
    public interface __xnDialogs
    {
        
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void WMCommand([In] int hDlg, [In, Out] ref int wParam, [In, Out] ref int lParam);
        
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void InitDialog([In] int hDlg);
        
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void FileChange([In] int hDlg);
        
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void FolderChange([In] int hDlg);
        
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void DialogOK([In, Out] ref bool bCancel);
        
        [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void TypeChange([In] int hDlg);
        
        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void DialogClose();
    }

    /// <summary>
    ///   <para>Encapsulates the methods and data required to maintain an event sink.</para>
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __xnDialogs_SinkHelper : __xnDialogs
    {
        
        /// <summary>
        /// One sink helper serves every event on the interface, but the providers fill exactly one
        /// delegate field per helper. Events that a helper was not set up for arrive and are
        /// ignored, because that field is null.
        /// </summary>
        public __xnDialogs_WMCommandEventHandler m_WMCommandDelegate;
        
        public __xnDialogs_InitDialogEventHandler m_InitDialogDelegate;
        
        public __xnDialogs_FileChangeEventHandler m_FileChangeDelegate;
        
        public __xnDialogs_FolderChangeEventHandler m_FolderChangeDelegate;
        
        public __xnDialogs_DialogOKEventHandler m_DialogOKDelegate;
        
        public __xnDialogs_TypeChangeEventHandler m_TypeChangeDelegate;
        
        public __xnDialogs_DialogCloseEventHandler m_DialogCloseDelegate;
        
        /// <summary>
        /// Holds the cookie returned by Advise. The provider passes it back to Unadvise when this
        /// helper is removed.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Called by the COM source. wParam and lParam are passed by reference, so any change the
        /// handler makes to them goes back to the caller. If no handler is set, the values come
        /// back unchanged.
        /// </summary>
        public void WMCommand(int hDlg, ref int wParam, ref int lParam)
        {
            if ((m_WMCommandDelegate != null))
            {
                m_WMCommandDelegate(hDlg, ref wParam, ref lParam);
                return;
            }
        }
        
        public void InitDialog(int hDlg)
        {
            if ((m_InitDialogDelegate != null))
            {
                m_InitDialogDelegate(hDlg);
                return;
            }
        }
        
        public void FileChange(int hDlg)
        {
            if ((m_FileChangeDelegate != null))
            {
                m_FileChangeDelegate(hDlg);
                return;
            }
        }
        
        public void FolderChange(int hDlg)
        {
            if ((m_FolderChangeDelegate != null))
            {
                m_FolderChangeDelegate(hDlg);
                return;
            }
        }
        
        /// <summary>
        /// A handler can set bCancel, and the new value is returned to the COM caller. With no
        /// handler set, bCancel comes back as it went in.
        /// </summary>
        public void DialogOK(ref bool bCancel)
        {
            if ((m_DialogOKDelegate != null))
            {
                m_DialogOKDelegate(ref bCancel);
                return;
            }
        }
        
        public void TypeChange(int hDlg)
        {
            if ((m_TypeChangeDelegate != null))
            {
                m_TypeChangeDelegate(hDlg);
                return;
            }
        }
        
        public void DialogClose()
        {
            if ((m_DialogCloseDelegate != null))
            {
                m_DialogCloseDelegate();
                return;
            }
        }
        
        /// <summary>
        /// Internal, so only this assembly can create sinks. Every field starts out empty, and the
        /// provider sets the cookie and the delegate after Advise.
        /// </summary>
        internal __xnDialogs_SinkHelper()
        {
            m_dwCookie = 0;
            m_WMCommandDelegate = null;
            m_InitDialogDelegate = null;
            m_FileChangeDelegate = null;
            m_FolderChangeDelegate = null;
            m_DialogOKDelegate = null;
            m_TypeChangeDelegate = null;
            m_DialogCloseDelegate = null;
        }
    }

    /// <summary>
    ///   <para>Provides methods for subscribing to events.</para>
    /// </summary>
    internal sealed partial class __xnDialogs_EventProvider : __xnDialogs_Event, IDisposable
    {
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint result = null;
            System.Guid g = new System.Guid(new byte[] {
                    5,
                    17,
                    87,
                    233,
                    23,
                    146,
                    251,
                    73,
                    129,
                    173,
                    190,
                    239,
                    228,
                    15,
                    88,
                    68});
            // Asks the container for the connection point whose interface ID matches the byte
            // array. This is the event interface's GUID written in Guid(byte[]) form, with the
            // first three fields in little-endian byte order, so it should track the Guid
            // attribute on __xnDialogs. If the container has no such point, it returns a failure
            // HRESULT, and interop raises that as an exception before any state is changed.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref g, out result);
            this.m_ConnectionPoint = result;
            // The helper list is created only together with a connection point. Callers use
            // "m_ConnectionPoint == null" to mean that both still need to be built.
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
            return;
        }
        
        public void add_WMCommand(__xnDialogs_WMCommandEventHandler h)
        {
            // Locks on the provider itself, so adds and removes for all seven events are
            // serialised over the shared list and connection point.
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                // Each handler gets its own sink and its own Advise cookie, so a handler added
                // twice becomes two independent subscriptions. Unadvise needs this cookie later.
                // If Advise throws, nothing is recorded and the lock is still released.
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_WMCommandDelegate = h;
                // The sink is stored only after Advise succeeds, so every listed helper holds a
                // live cookie.
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_WMCommand(__xnDialogs_WMCommandEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // A null list means nothing was ever added, or the last helper has already been
                // removed, so the remove returns without touching COM.
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            // Only the first helper whose delegate equals h is removed. If the
                            // same handler was added twice, it takes two removes to detach it. A
                            // handler that was never added is a no-op. Helpers that carry a
                            // delegate for a different event never match, because their field for
                            // this event is null.
                            if (((sh.m_WMCommandDelegate != null) 
                                        && sh.m_WMCommandDelegate.Equals(h)))
                            {
                                // The helper is taken out of the list before Unadvise. If Unadvise
                                // throws, the list has still lost the helper, and the connection
                                // point is not released.
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                // "count" was read before RemoveAt, so a value of 1 means the list
                                // is now empty. The connection point is then released and both
                                // fields are nulled, and the next add calls Init again.
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void add_InitDialog(__xnDialogs_InitDialogEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_InitDialogDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_InitDialog(__xnDialogs_InitDialogEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_InitDialogDelegate != null) 
                                        && sh.m_InitDialogDelegate.Equals(h)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void add_FileChange(__xnDialogs_FileChangeEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_FileChangeDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_FileChange(__xnDialogs_FileChangeEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_FileChangeDelegate != null) 
                                        && sh.m_FileChangeDelegate.Equals(h)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void add_FolderChange(__xnDialogs_FolderChangeEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_FolderChangeDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_FolderChange(__xnDialogs_FolderChangeEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_FolderChangeDelegate != null) 
                                        && sh.m_FolderChangeDelegate.Equals(h)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void add_DialogOK(__xnDialogs_DialogOKEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_DialogOKDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_DialogOK(__xnDialogs_DialogOKEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_DialogOKDelegate != null) 
                                        && sh.m_DialogOKDelegate.Equals(h)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void add_TypeChange(__xnDialogs_TypeChangeEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_TypeChangeDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_TypeChange(__xnDialogs_TypeChangeEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_TypeChangeDelegate != null) 
                                        && sh.m_TypeChangeDelegate.Equals(h)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void add_DialogClose(__xnDialogs_DialogCloseEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnDialogs_SinkHelper sh = new __xnDialogs_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_DialogCloseDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_DialogClose(__xnDialogs_DialogCloseEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnDialogs_SinkHelper sh = ((__xnDialogs_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_DialogCloseDelegate != null) 
                                        && sh.m_DialogCloseDelegate.Equals(h)))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        /// <summary>
        /// The container must implement IConnectionPointContainer, otherwise the cast throws here.
        /// No connection is made until the first add.
        /// </summary>
        public __xnDialogs_EventProvider(object container)
        {
            this.m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(container));
        }
        
        public void Dispose()
        {
            // Runs this object's Finalize through reflection, then suppresses the runtime's later
            // finalizer call so it cannot run a second time. Keep the two steps in this order.
            this.GetType().GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            System.GC.SuppressFinalize(this);
        }
    }

    [ComVisible(false)]
    public delegate void __xnTimer_OnTimerEventHandler();
    
    [ComImport()]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible)]
    [Guid("64AC25E5-0BBA-4EAA-8702-52CC1BF28111")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface __xnTimer
    {
        
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void OnTimer();
    }

    /// <summary>
    ///   <para>Encapsulates the methods and data required to maintain an event sink.</para>
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class __xnTimer_SinkHelper : __xnTimer
    {
        
        /// <summary>
        /// Each helper carries one handler and the cookie for its own Advise.
        /// </summary>
        public __xnTimer_OnTimerEventHandler m_OnTimerDelegate;
        
        public int m_dwCookie;
        
        /// <summary>
        /// Called on every tick the source fires. If no handler is set, the tick is dropped.
        /// </summary>
        public void OnTimer()
        {
            if ((m_OnTimerDelegate != null))
            {
                m_OnTimerDelegate();
                return;
            }
        }
        
        internal __xnTimer_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnTimerDelegate = null;
        }
    }

    /// <summary>
    ///   <para>Provides methods for subscribing to events.</para>
    /// </summary>
    internal sealed partial class __xnTimer_EventProvider : __xnTimer_Event, IDisposable
    {
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint result = null;
            System.Guid g = new System.Guid(new byte[] {
                    229,
                    37,
                    172,
                    100,
                    186,
                    11,
                    170,
                    78,
                    135,
                    2,
                    82,
                    204,
                    27,
                    242,
                    129,
                    17});
            // Same lookup as the dialog provider, here keyed by the timer event interface's GUID
            // in byte form. The byte array has to stay in step with the Guid attribute on
            // __xnTimer.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref g, out result);
            this.m_ConnectionPoint = result;
            // The list and the connection point live and die together. Remove nulls both of them
            // when it drops the last helper.
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
            return;
        }
        
        public void add_OnTimer(__xnTimer_OnTimerEventHandler h)
        {
            // Locks on the provider itself so that concurrent adds and removes cannot race on the
            // lazily created connection point and list.
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                __xnTimer_SinkHelper sh = new __xnTimer_SinkHelper();
                int cookie = 0;
                this.m_ConnectionPoint.Advise(sh, out cookie);
                sh.m_dwCookie = cookie;
                sh.m_OnTimerDelegate = h;
                this.m_aEventSinkHelpers.Add(sh);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        public void remove_OnTimer(__xnTimer_OnTimerEventHandler h)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_aEventSinkHelpers != null))
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if ((i < count))
                    {
                        do
                        {
                            __xnTimer_SinkHelper sh = ((__xnTimer_SinkHelper)(this.m_aEventSinkHelpers[i]));
                            if (((sh.m_OnTimerDelegate != null) 
                                        && sh.m_OnTimerDelegate.Equals(h)))
                            {
                                // The list entry is dropped before Unadvise, and "count" is the
                                // size before removal, so "count <= 1" means the list is now
                                // empty.
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(sh.m_dwCookie);
                                if ((count <= 1))
                                {
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i = (i + 1);
                        }
                        while ((i < count));
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
            return;
        }
        
        /// <summary>
        /// The cast fails at once if the container is not an IConnectionPointContainer. Connecting
        /// is put off until the first handler is added.
        /// </summary>
        public __xnTimer_EventProvider(object container)
        {
            this.m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(container));
        }
        
        public void Dispose()
        {
            this.GetType().GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            System.GC.SuppressFinalize(this);
        }
    }

    [Guid("C19DB19B-8C09-4D3F-A676-9AEA9B43CCBB")]
    public enum EShowHelpCommands : int
    {
        HELP_COMMAND = 258,
        HELP_CONTENTS = 3,
        HELP_CONTEXT = 1,
        HELP_CONTEXTPOPUP = 8,
        HELP_FORCEFILE = 9,
        HELP_HELPONHELP = 4,
        HELP_INDEX = 3,
        HELP_KEY = 257,
        HELP_MULTIKEY = 513,
        HELP_PARTIALKEY = 261,
        HELP_QUIT = 2,
        HELP_SETCONTENTS = 5,
        HELP_SETINDEX = 5,
        HELP_SETWINPOS = 515,
        HELP_FINDER = 11,
    }

    [Guid("C40F785F-7EBA-4C23-A145-879807487205")]
    public enum EShowHelpWindowPos : int
    {
        SW_HIDE = 0,
        SW_MAXIMIZE = 3,
        SW_MINIMIZE = 6,
        SW_SHOW = 5,
        SW_SHOWMAXIMIZED = 3,
        SW_SHOWMINIMIZED = 2,
        SW_SHOWMINNOACTIVE = 7,
        SW_SHOWNA = 8,
        SW_SHOWNOACTIVATE = 4,
        SW_SHOWNORMAL = 1,
    }

    [Guid("7A40071B-481D-4BB7-9855-8C5C655DD637")]
    public enum EncDecFormat : int
    {
        edfBase64 = 0,
        edfHex = 1,
        edfHexAscii = 2,
        edfHexAddr = 3,
        edfHexAsciiAddr = 4,
        edfHexRaw = 5,
    }

    [Guid("C2B8CD58-8099-4921-96CA-1BFDEFC74BF0")]
    public enum EncodeFolding : int
    {
        efCrLf = 0,
        efLf = 1,
        efNoFolding = 2,
    }
}
#pragma warning restore 1591
