/*
 * Wraps a COM ActiveX control in a Windows Forms AxHost so .NET code can read and set its
 * properties, call its methods and subscribe to its events. After AxHost creates the native
 * control, AttachInterfaces casts it into ocx. Every property and method then forwards to ocx, and
 * throws InvalidActiveXStateException while ocx is null. CreateSink connects an event multicaster
 * to the control's connection point. The control calls the multicaster, the multicaster calls the
 * internal RaiseOn... methods here, and those fire the public .NET events with this wrapper as
 * sender. DetachSink drops that connection through the saved cookie.
 */
using System.ComponentModel;

namespace AxTorvaLix
{

    /// <summary>
    ///    <para>
    ///      AxHost Wrapper Class for the ActiveX control
    ///       'MivolixFPHostControl'. This class handles the hosting of the ActiveX control and manages the 
    ///       communication between the control and the rest of the application.
    ///       Wrappers are typically used in Windows Forms designer (when the control is placed
    ///       on the design surface) as well as at runtime.
    ///    </para>
    /// </summary>
    [System.Windows.Forms.AxHost.ClsidAttribute("{e04d042e-01d5-4550-a050-77e8768e22df}")]
    [System.ComponentModel.DefaultEvent("OnOpen")]
    [System.ComponentModel.DesignTimeVisible(true)]
    public class AxMivolixFPHostControl : System.Windows.Forms.AxHost
    {
        /// <summary>
        /// Typed handle to the native control, assigned only in AttachInterfaces; it stays null
        /// before that or if the cast failed, and every member checks it before forwarding.
        /// </summary>
        private TorvaLix.IMivolixFPHostControl ocx;

        /// <summary>
        /// Sink object given to the COM connection point; it holds a reference back to this wrapper
        /// so native callbacks can become .NET events.
        /// </summary>
        private AxMivolixFPHostControlEventMulticaster eventMulticaster;

        /// <summary>
        /// Cookie for the connection made in CreateSink; DetachSink needs it to disconnect, and it
        /// stays null if CreateSink threw before assigning it.
        /// </summary>
        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;

        /// <summary>
        /// The CLSID string passed to AxHost matches the ClsidAttribute on the class; AxHost uses
        /// it to create the native control.
        /// </summary>
        public AxMivolixFPHostControl() :
                base("e04d042e-01d5-4550-a050-77e8768e22df")
        {
            // Registers AboutBox with AxHost so the host can show the control's about dialog; that
            // method throws InvalidActiveXStateException if called before the control is attached.
            SetAboutBoxDelegate(new System.Windows.Forms.AxHost.AboutBoxDelegate(this.AboutBox));
        }

        /// <summary>
        /// Hidden stops the designer from writing this value into generated form code, so it has to
        /// be set at runtime once the control exists; the DispId ties the property to the control's
        /// dispatch ID 1.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual TorvaLix.TxCommPort CommPort
        {
            get
            {
                // Same guard as in every member: with no attached control, the exception names the
                // member and whether it was a property get, a set or a method call.
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CommPort",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.CommPort;
            }
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CommPort",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.CommPort = value;
            }
        }

        /// <summary>
        /// Like CommPort, a read-write pass-through of the control's own enum value; the wrapper
        /// does no range check, so whatever is assigned reaches the control unchanged.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual TorvaLix.TxBaudRate BaudRate
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("BaudRate",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.BaudRate;
            }
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("BaudRate",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.BaudRate = value;
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual TorvaLix.TxProtocolType ProtocolType
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ProtocolType",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.ProtocolType;
            }
            set
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ProtocolType",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
                }
                this.ocx.ProtocolType = value;
            }
        }

        /// <summary>
        /// Published under the name CtlState but read from the control's State property; the
        /// wrapper offers no setter, so callers can only observe it.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual TorvaLix.TxFiscalState CtlState
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CtlState",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.State;
            }
        }

        /// <summary>
        /// Read-only pass-through; the wrapper keeps no copy, so each read asks the control again.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual TorvaLix.TxErrorType LastError
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("LastError",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.LastError;
            }
        }

        /// <summary>
        /// Read-only count reported by the control; GetExtraField takes a field number, but the
        /// wrapper never checks that number against this count.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public virtual int ExtraFieldsCount
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ExtraFieldsCount",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.ExtraFieldsCount;
            }
        }

        /// <summary>
        /// Raw short value from the control, returned without any decoding by the wrapper;
        /// PrinterStatus and ReturnCode below work the same way.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        public virtual short FiscalStatus
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("FiscalStatus",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.FiscalStatus;
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        public virtual short PrinterStatus
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PrinterStatus",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.PrinterStatus;
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        public virtual short ReturnCode
        {
            get
            {
                if ((this.ocx == null))
                {
                    throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ReturnCode",
                    System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return this.ocx.ReturnCode;
            }
        }

        /// <summary>
        /// Fired only through RaiseOnOnOpen, which the multicaster calls when the native control
        /// raises its callback; if CreateSink failed to connect, none of these events ever fire.
        /// </summary>
        public event System.EventHandler OnOpen;

        public event System.EventHandler OnClose;

        public event System.EventHandler OnAck;

        public event System.EventHandler OnNack;

        public event System.EventHandler OnIntermediateAnswer;

        public event System.EventHandler OnFinalAnswer;

        public event System.EventHandler OnError;

        /// <summary>
        /// Unlike the plain EventHandler events above, OnWrite and OnRead carry the string the
        /// control passes with the callback.
        /// </summary>
        public event AxTorvaLix.IMivolixFPHostControlEvents_OnWriteEventHandler OnWrite;

        public event AxTorvaLix.IMivolixFPHostControlEvents_OnReadEventHandler OnRead;

        /// <summary>
        /// Returns the control's boolean result unchanged; the wrapper does not check CommPort,
        /// BaudRate or ProtocolType before making the call.
        /// </summary>
        public virtual bool OpenPort()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("OpenPort",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool returnValue = this.ocx.OpenPort();
            return returnValue;
        }

        public virtual bool ClosePort()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ClosePort",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool returnValue = this.ocx.ClosePort();
            return returnValue;
        }

        /// <summary>
        /// Void pass-through; the wrapper reports no result and only the state guard can throw from
        /// here.
        /// </summary>
        public virtual void Purge()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Purge",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.Purge();
        }

        /// <summary>
        /// The string goes to the control as given, with no null or empty check here; the boolean
        /// result is the control's own.
        /// </summary>
        public virtual bool AddDataField(string dataField)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AddDataField",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool returnValue;
            returnValue = this.ocx.AddDataField(dataField);
            return returnValue;
        }

        /// <summary>
        /// Forwards the call and returns the control's boolean result; the wrapper itself keeps no
        /// record of fields added through AddDataField.
        /// </summary>
        public virtual bool SendCommand()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SendCommand",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool returnValue = this.ocx.SendCommand();
            return returnValue;
        }

        /// <summary>
        /// The field number is passed through without bounds checking; the returned string comes
        /// straight from the control.
        /// </summary>
        public virtual string GetExtraField(int fieldNumber)
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetExtraField",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            string returnValue;
            returnValue = this.ocx.GetExtraField(fieldNumber);
            return returnValue;
        }

        /// <summary>
        /// Also reached through the delegate registered in the constructor, so it is subject to the
        /// same attached-control guard.
        /// </summary>
        public virtual void AboutBox()
        {
            if ((this.ocx == null))
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AboutBox",
                System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.AboutBox();
        }

        /// <summary>
        /// AxHost calls this to hook up events. The multicaster is built first because the cookie
        /// needs it as the sink object. Any exception is swallowed, so control creation goes on
        /// with its events left unconnected.
        /// </summary>
        protected override void CreateSink()
        {
            // Create the Event Binder for this control
            try
            {
                this.eventMulticaster = new AxMivolixFPHostControlEventMulticaster(this);
                // Connects the multicaster to the control's connection point for
                // IMivolixFPHostControlEvents; if this fails, cookie stays null and no callbacks
                // arrive.
                this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(TorvaLix.IMivolixFPHostControlEvents));
            }
            catch (System.Exception)
            {
            }
        }

        protected override void DetachSink()
        {
            // Detach the Event Binder
            try
            {
                // If CreateSink never set cookie, the resulting exception is caught here as well,
                // so detaching cannot throw out of this method.
                this.cookie.Disconnect();
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Every member depends on this cast; if the ActiveX object does not implement
        /// IMivolixFPHostControl, ocx stays null and later calls throw state exceptions.
        /// </summary>
        protected override void AttachInterfaces()
        {
            // Query for all used control interfaces
            try
            {
                this.ocx = ((TorvaLix.IMivolixFPHostControl)(this.GetOcx()));
            }
            catch (System.Exception)
            {
            }
        }

        // Event delegators
        internal void RaiseOnOnOpen(object sender, System.EventArgs e)
        {
            // Called by the multicaster; the null check skips the call when nobody is subscribed,
            // so a callback with no handlers is dropped without error.
            if ((this.OnOpen != null))
            {
                this.OnOpen(sender, e);
            }
        }

        internal void RaiseOnOnClose(object sender, System.EventArgs e)
        {
            if ((this.OnClose != null))
            {
                this.OnClose(sender, e);
            }
        }

        internal void RaiseOnOnAck(object sender, System.EventArgs e)
        {
            if ((this.OnAck != null))
            {
                this.OnAck(sender, e);
            }
        }

        internal void RaiseOnOnNack(object sender, System.EventArgs e)
        {
            if ((this.OnNack != null))
            {
                this.OnNack(sender, e);
            }
        }

        internal void RaiseOnOnIntermediateAnswer(object sender, System.EventArgs e)
        {
            if ((this.OnIntermediateAnswer != null))
            {
                this.OnIntermediateAnswer(sender, e);
            }
        }

        internal void RaiseOnOnFinalAnswer(object sender, System.EventArgs e)
        {
            if ((this.OnFinalAnswer != null))
            {
                this.OnFinalAnswer(sender, e);
            }
        }

        internal void RaiseOnOnError(object sender, System.EventArgs e)
        {
            if ((this.OnError != null))
            {
                this.OnError(sender, e);
            }
        }

        /// <summary>
        /// The event object built by the multicaster is handed to subscribers unchanged, so every
        /// handler sees the same instance.
        /// </summary>
        internal void RaiseOnOnWrite(object sender, AxTorvaLix.IMivolixFPHostControlEvents_OnWriteEvent e)
        {
            if ((this.OnWrite != null))
            {
                this.OnWrite(sender, e);
            }
        }

        internal void RaiseOnOnRead(object sender, AxTorvaLix.IMivolixFPHostControlEvents_OnReadEvent e)
        {
            if ((this.OnRead != null))
            {
                this.OnRead(sender, e);
            }
        }
    }

    /// <summary>
    /// Carries the string from the control's OnWrite callback in a public field that the
    /// constructor sets and any handler can overwrite.
    /// </summary>
    public class IMivolixFPHostControlEvents_OnWriteEvent
    {

        public string value;

        public IMivolixFPHostControlEvents_OnWriteEvent(string value)
        {
            this.value = value;
        }
    }

    /// <summary>
    /// Same shape as the write-event class, holding the string from the control's OnRead callback.
    /// </summary>
    public class IMivolixFPHostControlEvents_OnReadEvent
    {

        public string value;

        public IMivolixFPHostControlEvents_OnReadEvent(string value)
        {
            this.value = value;
        }
    }

    /// <summary>
    /// Handler signature for OnRead; the OnWrite one below mirrors it with the write-event argument
    /// type.
    /// </summary>
    public delegate void IMivolixFPHostControlEvents_OnReadEventHandler(object sender, IMivolixFPHostControlEvents_OnReadEvent e);

    public delegate void IMivolixFPHostControlEvents_OnWriteEventHandler(object sender, IMivolixFPHostControlEvents_OnWriteEvent e);
}
