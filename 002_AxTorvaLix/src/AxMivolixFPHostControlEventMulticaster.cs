/*
 * Receives event callbacks from the native control through the COM connection point and turns each
 * one into a call on the owning wrapper's matching RaiseOn... method. Parameterless callbacks
 * become plain EventArgs, while OnWrite and OnRead wrap their string in the event-argument
 * classes. Every event is raised with the wrapper, not this sink, as sender.
 */
namespace AxTorvaLix
{
    /// <summary>
    /// ClassInterfaceType.None keeps COM from generating a class interface, so the control reaches
    /// this object only through the implemented event interface.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class AxMivolixFPHostControlEventMulticaster : TorvaLix.IMivolixFPHostControlEvents
    {
        /// <summary>
        /// Set once by the constructor; every callback forwards through it.
        /// </summary>
        private AxTorvaLix.AxMivolixFPHostControl parent;

        public AxMivolixFPHostControlEventMulticaster(
            AxTorvaLix.AxMivolixFPHostControl parent)
        {
            this.parent = parent;
        }

        public virtual void OnOpen()
        {
            // A fresh EventArgs is made for each callback and passed to subscribers as is.
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnOpen(this.parent, e);
        }

        public virtual void OnClose()
        {
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnClose(this.parent, e);
        }

        public virtual void OnAck()
        {
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnAck(this.parent, e);
        }

        public virtual void OnNack()
        {
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnNack(this.parent, e);
        }

        public virtual void OnIntermediateAnswer()
        {
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnIntermediateAnswer(this.parent, e);
        }

        public virtual void OnFinalAnswer()
        {
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnFinalAnswer(this.parent, e);
        }

        public virtual void OnError()
        {
            System.EventArgs e = new System.EventArgs();

            this.parent.RaiseOnOnError(this.parent, e);
        }

        public virtual void OnWrite(string value)
        {
            // The control's string goes into the argument object as given, null included, with no
            // copying or checks.
            AxTorvaLix.IMivolixFPHostControlEvents_OnWriteEvent e = new AxTorvaLix.IMivolixFPHostControlEvents_OnWriteEvent(value);

            this.parent.RaiseOnOnWrite(this.parent, e);
        }

        public virtual void OnRead(string value)
        {
            AxTorvaLix.IMivolixFPHostControlEvents_OnReadEvent e = new AxTorvaLix.IMivolixFPHostControlEvents_OnReadEvent(value);

            this.parent.RaiseOnOnRead(this.parent, e);
        }
    }
}
