/*
 * Hosts a COM control in a Windows Forms form and connects it both ways. AxOnlineBooksCtrl creates
 * the control from its class id, casts it to its interface and forwards property reads and method
 * calls to it, throwing InvalidActiveXStateException while no interface is attached.
 * AxOnlineBooksCtrlEventMulticaster is registered as the COM event sink; it turns each callback's
 * arguments into one of the event classes below and asks the wrapper to raise the matching .NET
 * event. For callbacks with ref or out parameters, the sink copies the event object's fields back
 * after handlers run, so handlers answer the control by setting fields. CreateSink passes the ocx
 * field that AttachInterfaces sets, so it relies on that cast having run first.
 */
namespace AxONLINEBOOKSLib {
    using System;
    using System.ComponentModel;
    using System.Drawing.Design;
    using System.Windows.Forms;
    using System.Runtime.InteropServices;

    /// <summary>
    /// DefaultEvent makes LookForBooksDone the event the designer wires up by default; the class id
    /// here and the string passed to the base constructor name the same COM class, which AxHost
    /// uses to create the control.
    /// </summary>
    [ DesignTimeVisible(true) ]
    [ DefaultEvent("LookForBooksDone") ]
    [ AxHost.ClsidAttribute("{4fac63d5-0052-44af-accb-445da071f981}") ]
    public class AxOnlineBooksCtrl : System.Windows.Forms.AxHost {
        /// <summary>
        /// Interface of the hosted control; null until AttachInterfaces casts GetOcx()
        /// successfully, and every property and method below checks it before calling through.
        /// </summary>
        private ONLINEBOOKSLib.IOnlineBooksCtrl ocx;
        /// <summary>
        /// Created in CreateSink; receives the COM event callbacks and routes them back to this
        /// wrapper's RaiseOn methods.
        /// </summary>
        private AxOnlineBooksCtrlEventMulticaster eventMulticaster;
        /// <summary>
        /// Connection made in CreateSink and broken in DetachSink through Disconnect.
        /// </summary>
        private AxHost.ConnectionPointCookie cookie;

        /// <summary>
        /// AxHost creates the COM object from this class id when the control is realized; until
        /// then members that need ocx throw.
        /// </summary>
        public AxOnlineBooksCtrl() : 
                base("4fac63d5-0052-44af-accb-445da071f981") {
        }
        
        /// <summary>
        /// Hidden and non-browsable: the designer neither shows this in the property grid nor
        /// writes it into generated code, since the value is a live COM object read from the
        /// control.
        /// </summary>
        [DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [DispId(1)]
        [Browsable(false)]
        public virtual ONLINEBOOKSLib.BookSites BookSites {
            get {
                // The check turns a missing interface into InvalidActiveXStateException naming the
                // property and PropertyGet, instead of a NullReferenceException on the next line.
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("BookSites", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.BookSites;
            }
        }
        
        [DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [DispId(2)]
        [Browsable(false)]
        public virtual ONLINEBOOKSLib.BookSite KESISite {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("KESISite", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.KESISite;
            }
        }
        
        [DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        [DispId(6)]
        [Browsable(false)]
        public virtual ONLINEBOOKSLib.BookSites MagSites {
            get {
                if ((this.ocx == null)) {
                    throw new AxHost.InvalidActiveXStateException("MagSites", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.MagSites;
            }
        }
        
        /// <summary>
        /// These events are raised only through the internal RaiseOn methods below, which the sink
        /// calls when the control fires its COM events.
        /// </summary>
        public event _IOnlineBooksCtrlEvents_LookForBooksDoneEventHandler LookForBooksDone;
        
        public event _IOnlineBooksCtrlEvents_FetchDoneEventHandler FetchDone;
        
        public event _IOnlineBooksCtrlEvents_LookForBooksProgressEventHandler LookForBooksProgress;
        
        public event _IOnlineBooksCtrlEvents_FetchProgressEventHandler FetchProgress;
        
        public event _IOnlineBooksCtrlEvents_SearchDoneEventHandler SearchDone;
        
        public event _IOnlineBooksCtrlEvents_SearchProgressEventHandler SearchProgress;
        
        public event _IOnlineBooksCtrlEvents_RequestLoginEventHandler RequestLogin;
        
        public event _IOnlineBooksCtrlEvents_RequestFormatSelectionEventHandler RequestFormatSelection;
        
        public event _IOnlineBooksCtrlEvents_RequestMemberSelectionEventHandler RequestMemberSelection;
        
        /// <summary>
        /// The paths, password and timeout go to the control unchanged; the wrapper does not check
        /// any of them.
        /// </summary>
        public virtual void DecryptBookshareFile(string inputFile, string outputFile, string password, int msTimeout) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("DecryptBookshareFile", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.DecryptBookshareFile(inputFile, outputFile, password, msTimeout);
        }
        
        /// <summary>
        /// Returns the control's answer directly; with no interface attached it throws
        /// InvalidActiveXStateException rather than returning false.
        /// </summary>
        public virtual bool IsEncryptedBookshare(string filename) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("IsEncryptedBookshare", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool returnValue = this.ocx.IsEncryptedBookshare(filename);
            return returnValue;
        }
        
        /// <summary>
        /// Passes both collections to the control and returns whatever collection it gives back;
        /// the wrapper does not combine them itself.
        /// </summary>
        public virtual ONLINEBOOKSLib.BookInfos MergeInfos(ONLINEBOOKSLib.BookInfos arg1, ONLINEBOOKSLib.BookInfos arg2) {
            if ((this.ocx == null)) {
                throw new AxHost.InvalidActiveXStateException("MergeInfos", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ONLINEBOOKSLib.BookInfos returnValue = this.ocx.MergeInfos(arg1, arg2);
            return returnValue;
        }
        
        /// <summary>
        /// AxHost calls this to hook up events. The multicaster is built first because the cookie
        /// constructor registers it with the control's connection point for the
        /// _IOnlineBooksCtrlEvents interface. Any exception is swallowed, so the control still
        /// works without events.
        /// </summary>
        protected override void CreateSink() {
            try {
                this.eventMulticaster = new AxOnlineBooksCtrlEventMulticaster(this);
                this.cookie = new AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(ONLINEBOOKSLib._IOnlineBooksCtrlEvents));
            }
            catch (System.Exception ) {
            }
        }
        
        /// <summary>
        /// Exceptions are swallowed here, including the one raised when CreateSink never set
        /// cookie, so teardown continues.
        /// </summary>
        protected override void DetachSink() {
            try {
                this.cookie.Disconnect();
            }
            catch (System.Exception ) {
            }
        }
        
        /// <summary>
        /// AxHost calls this once the COM object exists. If the cast to IOnlineBooksCtrl fails, the
        /// exception is swallowed and ocx stays null, so every property and method above throws
        /// InvalidActiveXStateException.
        /// </summary>
        protected override void AttachInterfaces() {
            try {
                this.ocx = ((ONLINEBOOKSLib.IOnlineBooksCtrl)(this.GetOcx()));
            }
            catch (System.Exception ) {
            }
        }
        
        /// <summary>
        /// Each RaiseOn method invokes its event only when it has subscribers. With none, the call
        /// does nothing, and any reply fields on e keep the values they were built with. sender is
        /// the wrapper control, as the sink passes it.
        /// </summary>
        internal void RaiseOnLookForBooksDone(object sender, _IOnlineBooksCtrlEvents_LookForBooksDoneEvent e) {
            if ((this.LookForBooksDone != null)) {
                this.LookForBooksDone(sender, e);
            }
        }
        
        internal void RaiseOnFetchDone(object sender, _IOnlineBooksCtrlEvents_FetchDoneEvent e) {
            if ((this.FetchDone != null)) {
                this.FetchDone(sender, e);
            }
        }
        
        internal void RaiseOnLookForBooksProgress(object sender, _IOnlineBooksCtrlEvents_LookForBooksProgressEvent e) {
            if ((this.LookForBooksProgress != null)) {
                this.LookForBooksProgress(sender, e);
            }
        }
        
        internal void RaiseOnFetchProgress(object sender, _IOnlineBooksCtrlEvents_FetchProgressEvent e) {
            if ((this.FetchProgress != null)) {
                this.FetchProgress(sender, e);
            }
        }
        
        internal void RaiseOnSearchDone(object sender, _IOnlineBooksCtrlEvents_SearchDoneEvent e) {
            if ((this.SearchDone != null)) {
                this.SearchDone(sender, e);
            }
        }
        
        internal void RaiseOnSearchProgress(object sender, _IOnlineBooksCtrlEvents_SearchProgressEvent e) {
            if ((this.SearchProgress != null)) {
                this.SearchProgress(sender, e);
            }
        }
        
        internal void RaiseOnRequestLogin(object sender, _IOnlineBooksCtrlEvents_RequestLoginEvent e) {
            if ((this.RequestLogin != null)) {
                this.RequestLogin(sender, e);
            }
        }
        
        internal void RaiseOnRequestFormatSelection(object sender, _IOnlineBooksCtrlEvents_RequestFormatSelectionEvent e) {
            if ((this.RequestFormatSelection != null)) {
                this.RequestFormatSelection(sender, e);
            }
        }
        
        internal void RaiseOnRequestMemberSelection(object sender, _IOnlineBooksCtrlEvents_RequestMemberSelectionEvent e) {
            if ((this.RequestMemberSelection != null)) {
                this.RequestMemberSelection(sender, e);
            }
        }
    }
    
    /// <summary>
    /// Arguments for LookForBooksDone; the sink fills the public fields once and does not read them
    /// back.
    /// </summary>
    public class _IOnlineBooksCtrlEvents_LookForBooksDoneEvent {
        public ONLINEBOOKSLib.BookSite bookSite;
        public int errorCode;
        public string errorMsg;
        public _IOnlineBooksCtrlEvents_LookForBooksDoneEvent(ONLINEBOOKSLib.BookSite bookSite, int errorCode, string errorMsg) {
            this.bookSite = bookSite;
            this.errorCode = errorCode;
            this.errorMsg = errorMsg;
        }
    }
    
    /// <summary>
    /// destFileNames is the only field here that the sink copies back to the control after handlers
    /// run, so a handler may replace the array.
    /// </summary>
    public class _IOnlineBooksCtrlEvents_FetchDoneEvent {
        public ONLINEBOOKSLib.bookInfo bookInfo;
        public System.Array destFileNames;
        public int errorCode;
        public string errorMsg;
        public _IOnlineBooksCtrlEvents_FetchDoneEvent(ONLINEBOOKSLib.bookInfo bookInfo, System.Array destFileNames, int errorCode, string errorMsg) {
            this.bookInfo = bookInfo;
            this.destFileNames = destFileNames;
            this.errorCode = errorCode;
            this.errorMsg = errorMsg;
        }
    }
    
    /// <summary>
    /// transferred and downloadSize reach handlers exactly as the control reports them, with no
    /// fraction computed here; for 512 of 2048 a handler would compute 512 * 100 / 2048 = 25
    /// percent itself.
    /// </summary>
    public class _IOnlineBooksCtrlEvents_LookForBooksProgressEvent {
        public ONLINEBOOKSLib.BookSite bookSite;
        public int transferred;
        public int downloadSize;
        public _IOnlineBooksCtrlEvents_LookForBooksProgressEvent(ONLINEBOOKSLib.BookSite bookSite, int transferred, int downloadSize) {
            this.bookSite = bookSite;
            this.transferred = transferred;
            this.downloadSize = downloadSize;
        }
    }
    
    public class _IOnlineBooksCtrlEvents_FetchProgressEvent {
        public ONLINEBOOKSLib.bookInfo bookInfo;
        public int transferred;
        public int downloadSize;
        public _IOnlineBooksCtrlEvents_FetchProgressEvent(ONLINEBOOKSLib.bookInfo bookInfo, int transferred, int downloadSize) {
            this.bookInfo = bookInfo;
            this.transferred = transferred;
            this.downloadSize = downloadSize;
        }
    }
    
    public class _IOnlineBooksCtrlEvents_SearchDoneEvent {
        public ONLINEBOOKSLib.BookSite bookSite;
        public ONLINEBOOKSLib.BookInfos results;
        public int errorCode;
        public string errorMsg;
        public _IOnlineBooksCtrlEvents_SearchDoneEvent(ONLINEBOOKSLib.BookSite bookSite, ONLINEBOOKSLib.BookInfos results, int errorCode, string errorMsg) {
            this.bookSite = bookSite;
            this.results = results;
            this.errorCode = errorCode;
            this.errorMsg = errorMsg;
        }
    }
    
    public class _IOnlineBooksCtrlEvents_SearchProgressEvent {
        public ONLINEBOOKSLib.BookSite bookSite;
        public int transferred;
        public int downloadSize;
        public _IOnlineBooksCtrlEvents_SearchProgressEvent(ONLINEBOOKSLib.BookSite bookSite, int transferred, int downloadSize) {
            this.bookSite = bookSite;
            this.transferred = transferred;
            this.downloadSize = downloadSize;
        }
    }
    
    /// <summary>
    /// Only bookSite comes in. userName, password and cancel start as null, null and false, and
    /// they are the handler's answer, copied to the control's out parameters. With no handler, the
    /// control receives exactly those defaults.
    /// </summary>
    public class _IOnlineBooksCtrlEvents_RequestLoginEvent {
        public ONLINEBOOKSLib.BookSite bookSite;
        public string userName;
        public string password;
        public bool cancel;
        public _IOnlineBooksCtrlEvents_RequestLoginEvent(ONLINEBOOKSLib.BookSite bookSite) {
            this.bookSite = bookSite;
        }
    }
    
    /// <summary>
    /// Built from the control's current ref values, so cancel and selectionIndex start as the
    /// control set them; formatNames, cancel and selectionIndex are all copied back afterwards.
    /// </summary>
    public class _IOnlineBooksCtrlEvents_RequestFormatSelectionEvent {
        public ONLINEBOOKSLib.bookInfo bookInfo;
        public System.Array formatNames;
        public bool cancel;
        public int selectionIndex;
        public _IOnlineBooksCtrlEvents_RequestFormatSelectionEvent(ONLINEBOOKSLib.bookInfo bookInfo, System.Array formatNames, bool cancel, int selectionIndex) {
            this.bookInfo = bookInfo;
            this.formatNames = formatNames;
            this.cancel = cancel;
            this.selectionIndex = selectionIndex;
        }
    }
    
    /// <summary>
    /// Same shape and round trip as the format selection event, over member names instead.
    /// </summary>
    public class _IOnlineBooksCtrlEvents_RequestMemberSelectionEvent {
        public ONLINEBOOKSLib.bookInfo bookInfo;
        public System.Array memberNames;
        public bool cancel;
        public int selectionIndex;
        public _IOnlineBooksCtrlEvents_RequestMemberSelectionEvent(ONLINEBOOKSLib.bookInfo bookInfo, System.Array memberNames, bool cancel, int selectionIndex) {
            this.bookInfo = bookInfo;
            this.memberNames = memberNames;
            this.cancel = cancel;
            this.selectionIndex = selectionIndex;
        }
    }
    
    /// <summary>
    /// ClassInterface None means COM sees only the implemented event interface on this sink. Each
    /// callback wraps its arguments, raises the wrapper's event synchronously, then returns to the
    /// control.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public class AxOnlineBooksCtrlEventMulticaster : ONLINEBOOKSLib._IOnlineBooksCtrlEvents {
        /// <summary>
        /// Wrapper whose RaiseOn methods every callback calls; it is also passed as the sender.
        /// </summary>
        private AxOnlineBooksCtrl parent;
        public AxOnlineBooksCtrlEventMulticaster(AxOnlineBooksCtrl parent) {
            this.parent = parent;
        }
        
        public virtual void LookForBooksDone(ONLINEBOOKSLib.BookSite bookSite, int errorCode, string errorMsg) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_LookForBooksDoneEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_LookForBooksDoneEvent(bookSite, errorCode, errorMsg);
            this.parent.RaiseOnLookForBooksDone(this.parent, e);
        }
        
        /// <summary>
        /// Order matters: the ref array is assigned from e only after RaiseOnFetchDone returns, so
        /// whatever the last handler left in e.destFileNames goes back to the control.
        /// </summary>
        public virtual void FetchDone(ONLINEBOOKSLib.bookInfo bookInfo, ref System.Array destFileNames, int errorCode, string errorMsg) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_FetchDoneEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_FetchDoneEvent(bookInfo, destFileNames, errorCode, errorMsg);
            this.parent.RaiseOnFetchDone(this.parent, e);
	    destFileNames = e.destFileNames;
        }
        
        public virtual void LookForBooksProgress(ONLINEBOOKSLib.BookSite bookSite, int transferred, int downloadSize) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_LookForBooksProgressEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_LookForBooksProgressEvent(bookSite, transferred, downloadSize);
            this.parent.RaiseOnLookForBooksProgress(this.parent, e);
        }
        
        public virtual void FetchProgress(ONLINEBOOKSLib.bookInfo bookInfo, int transferred, int downloadSize) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_FetchProgressEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_FetchProgressEvent(bookInfo, transferred, downloadSize);
            this.parent.RaiseOnFetchProgress(this.parent, e);
        }
        
        public virtual void SearchDone(ONLINEBOOKSLib.BookSite bookSite, ONLINEBOOKSLib.BookInfos results, int errorCode, string errorMsg) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_SearchDoneEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_SearchDoneEvent(bookSite, results, errorCode, errorMsg);
            this.parent.RaiseOnSearchDone(this.parent, e);
        }
        
        public virtual void SearchProgress(ONLINEBOOKSLib.BookSite bookSite, int transferred, int downloadSize) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_SearchProgressEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_SearchProgressEvent(bookSite, transferred, downloadSize);
            this.parent.RaiseOnSearchProgress(this.parent, e);
        }
        
        /// <summary>
        /// out parameters must be assigned before returning, and the three copies from e do that
        /// whether or not a handler ran.
        /// </summary>
        public virtual void RequestLogin(ONLINEBOOKSLib.BookSite bookSite, out string userName, out string password, out bool cancel) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_RequestLoginEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_RequestLoginEvent(bookSite);
            this.parent.RaiseOnRequestLogin(this.parent, e);
	    userName = e.userName;
	    password = e.password;
	    cancel = e.cancel;
        }
        
        /// <summary>
        /// Trace: the control passes selectionIndex 0 and cancel false, and a handler sets
        /// e.selectionIndex = 2. After the raise, selectionIndex becomes 2, cancel stays false, and
        /// formatNames is whatever array e holds.
        /// </summary>
        public virtual void RequestFormatSelection(ONLINEBOOKSLib.bookInfo bookInfo, ref System.Array formatNames, ref bool cancel, ref int selectionIndex) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_RequestFormatSelectionEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_RequestFormatSelectionEvent(bookInfo, formatNames, cancel, selectionIndex);
            this.parent.RaiseOnRequestFormatSelection(this.parent, e);
            formatNames = e.formatNames;
	    cancel = e.cancel;
	    selectionIndex = e.selectionIndex;
        }
        
        /// <summary>
        /// The round trip matches RequestFormatSelection, with memberNames in place of formatNames.
        /// </summary>
        public virtual void RequestMemberSelection(ONLINEBOOKSLib.bookInfo bookInfo, ref System.Array memberNames, ref bool cancel, ref int selectionIndex) {
            AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_RequestMemberSelectionEvent e = new AxONLINEBOOKSLib._IOnlineBooksCtrlEvents_RequestMemberSelectionEvent(bookInfo, memberNames, cancel, selectionIndex);
            this.parent.RaiseOnRequestMemberSelection(this.parent, e);
            memberNames = e.memberNames;
	    cancel = e.cancel;
	    selectionIndex = e.selectionIndex;
        }
    }
    
    /// <summary>
    /// One delegate per event class; each receives the wrapper control as sender.
    /// </summary>
    public delegate void _IOnlineBooksCtrlEvents_FetchDoneEventHandler(object sender, _IOnlineBooksCtrlEvents_FetchDoneEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_FetchProgressEventHandler(object sender, _IOnlineBooksCtrlEvents_FetchProgressEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_LookForBooksDoneEventHandler(object sender, _IOnlineBooksCtrlEvents_LookForBooksDoneEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_LookForBooksProgressEventHandler(object sender, _IOnlineBooksCtrlEvents_LookForBooksProgressEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_RequestFormatSelectionEventHandler(object sender, _IOnlineBooksCtrlEvents_RequestFormatSelectionEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_RequestLoginEventHandler(object sender, _IOnlineBooksCtrlEvents_RequestLoginEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_RequestMemberSelectionEventHandler(object sender, _IOnlineBooksCtrlEvents_RequestMemberSelectionEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_SearchDoneEventHandler(object sender, _IOnlineBooksCtrlEvents_SearchDoneEvent e);
    
    public delegate void _IOnlineBooksCtrlEvents_SearchProgressEventHandler(object sender, _IOnlineBooksCtrlEvents_SearchProgressEvent e);
}
