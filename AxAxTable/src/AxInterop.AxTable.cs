/*
 * Hosts an ActiveX control in a Windows Forms AxHost and exposes its COM events as .NET events.
 * AxHost calls AttachInterfaces to cache the control's ICtrl interface, then CreateSink to connect
 * an AxCtrlEventMulticaster to the control's _ITableEvents connection point; DetachSink later
 * disconnects it through the saved cookie. When the control fires an event, the multicaster wraps
 * the arguments in an event-args object and calls the matching Raise method on its parent AxCtrl,
 * which invokes the subscribed handlers. The property getters read through the cached interface
 * and throw while it is unset.
 */
namespace AxAxTable {
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The CLSID here is the same one passed to the base constructor, which AxHost uses to create
    /// the control.
    /// </summary>
    [AxHost.ClsidAttribute("{f1027f5d-60e7-4b24-8e66-8d0580c1c493}")]
    [DefaultEvent("CommandExecuted")]
    [DesignTimeVisible(true)]
    public class AxCtrl
        : AxHost
    {
        /// <summary>
        /// Set only by AttachInterfaces; it stays null until then, or if the cast there throws, and
        /// each property getter checks it.
        /// </summary>
        private AxTable.ICtrl ocx;
        /// <summary>
        /// Passed to the connection point as the event sink; the field keeps a reference to it for
        /// as long as the connection lasts.
        /// </summary>
        private AxCtrlEventMulticaster eventMulticaster;
        /// <summary>
        /// Produced when the sink is connected; DetachSink needs it to disconnect.
        /// </summary>
        private AxHost.ConnectionPointCookie cookie;

        /// <summary>
        /// Delegate chains maintained by the event accessors below and invoked by the Raise
        /// methods.
        /// </summary>
        private _ITableEvents_ReportMessageEventHandler reportMessageHandler;
        private _ITableEvents_CommandExecutedEventHandler commandExecutedHandler;

        public AxCtrl() : 
                base("f1027f5d-60e7-4b24-8e66-8d0580c1c493")
        {
        }

        /// <summary>
        /// The value can only be read from a live control, so it is neither serialized by the
        /// designer nor shown in the property grid.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [BrowsableAttribute(false)]
        [DispId(-515)]
        [ComAliasName("System.Int32")]
        public virtual int Window
        {
            get
            {
                // Before AttachInterfaces succeeds, reading the property reports an invalid
                // ActiveX state instead of dereferencing null.
                if ((this.ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("Window", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.Window;
            }
        }

        [BrowsableAttribute(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DispId(1610743809)]
        public virtual AxTable.ITable Table
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("Table", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.Table;
            }
        }

        public event _ITableEvents_ReportMessageEventHandler ReportMessage {
            // Synchronized locks the instance, so two concurrent subscriptions cannot overwrite
            // each other's Combine or Remove result.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.reportMessageHandler = (_ITableEvents_ReportMessageEventHandler)System.Delegate.Combine(this.reportMessageHandler, value);
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.reportMessageHandler = (_ITableEvents_ReportMessageEventHandler)System.Delegate.Remove(this.reportMessageHandler, value);
            }
        }

        public event _ITableEvents_CommandExecutedEventHandler CommandExecuted {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.commandExecutedHandler = (_ITableEvents_CommandExecutedEventHandler)System.Delegate.Combine(this.commandExecutedHandler, value);
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.commandExecutedHandler = (_ITableEvents_CommandExecutedEventHandler)System.Delegate.Remove(this.commandExecutedHandler, value);
            }
        }

        /// <summary>
        /// Any exception is discarded; in that case no events reach the .NET handlers.
        /// </summary>
        protected override void CreateSink()
        {
            try {
                eventMulticaster = new AxCtrlEventMulticaster(this);
                cookie = new AxHost.ConnectionPointCookie(this.ocx, eventMulticaster, typeof(AxTable._ITableEvents));
            }
            catch (System.Exception) {
            }
        }

        /// <summary>
        /// Exceptions are discarded, including the one raised when no cookie was ever created.
        /// </summary>
        protected override void DetachSink()
        {
            try {
                cookie.Disconnect();
            }
            catch (System.Exception) {
            }
        }

        /// <summary>
        /// If GetOcx does not return an ICtrl, the cast throws, the exception is discarded and ocx
        /// stays null.
        /// </summary>
        protected override void AttachInterfaces()
        {
            try {
                ocx = ((AxTable.ICtrl)(this.GetOcx()));
            }
            catch (System.Exception) {
            }
        }

        internal void RaiseOnReportMessage(object sender, _ITableEvents_ReportMessageEvent e)
        {
            // The delegate is null when nobody has subscribed, or after Delegate.Remove takes out
            // the last handler.
            if ((this.reportMessageHandler != null)) {
                this.reportMessageHandler(sender, e);
            }
        }

        internal void RaiseOnCommandExecuted(object sender, _ITableEvents_CommandExecutedEvent e)
        {
            if ((this.commandExecutedHandler != null)) {
                this.commandExecutedHandler(sender, e);
            }
        }
    }

    /// <summary>
    /// Carries the ReportMessage COM argument unchanged as a public field.
    /// </summary>
    public class _ITableEvents_ReportMessageEvent
    {
        public AxTable.IError pError;

        public _ITableEvents_ReportMessageEvent(AxTable.IError pError)
        {
            this.pError = pError;
        }
    }

    /// <summary>
    /// Carries the four CommandExecuted COM arguments unchanged, in the same order as the sink
    /// method receives them.
    /// </summary>
    public class _ITableEvents_CommandExecutedEvent
    {
        public string eventType;

        public string commandClass;

        public string commandName;

        public AxTable.IAttributeBase pAttribute;

        public _ITableEvents_CommandExecutedEvent(string eventType, string commandClass, string commandName, AxTable.IAttributeBase pAttribute)
        {
            this.eventType = eventType;
            this.commandClass = commandClass;
            this.commandName = commandName;
            this.pAttribute = pAttribute;
        }
    }

    /// <summary>
    /// Implements the COM event interface; each callback builds an event-args object and forwards
    /// it to the parent, which becomes the sender handlers see.
    /// </summary>
    public class AxCtrlEventMulticaster
        : AxTable._ITableEvents
    {
        private AxCtrl parent;

        public AxCtrlEventMulticaster(AxCtrl parent)
        {
            this.parent = parent;
        }

        public virtual void ReportMessage(AxTable.IError pError)
        {
            _ITableEvents_ReportMessageEvent e = new _ITableEvents_ReportMessageEvent(pError);
            parent.RaiseOnReportMessage(parent, e);
        }

        public virtual void CommandExecuted(string eventType, string commandClass, string commandName, AxTable.IAttributeBase pAttribute)
        {
            _ITableEvents_CommandExecutedEvent e = new _ITableEvents_CommandExecutedEvent(eventType, commandClass, commandName, pAttribute);
            parent.RaiseOnCommandExecuted(parent, e);
        }
    }

    /// <summary>
    /// Handler signatures used by the two events on AxCtrl.
    /// </summary>
    public delegate void _ITableEvents_ReportMessageEventHandler(object sender, _ITableEvents_ReportMessageEvent e);
    public delegate void _ITableEvents_CommandExecutedEventHandler(object sender, _ITableEvents_CommandExecutedEvent e);
}
