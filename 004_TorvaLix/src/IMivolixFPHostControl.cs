namespace TorvaLix
{
	// Summary:
	//     Interface of the MivolixFPHostControl ActiveX control, as AxTorvaLix.AxMivolixFPHostControl
	//     calls it through the object that AxHost attaches.
	public interface IMivolixFPHostControl
	{
		TxCommPort CommPort { get; set; }
		TxBaudRate BaudRate { get; set; }
		TxProtocolType ProtocolType { get; set; }
		TxFiscalState State { get; }
		TxErrorType LastError { get; }
		int ExtraFieldsCount { get; }
		short FiscalStatus { get; }
		short PrinterStatus { get; }
		short ReturnCode { get; }
		bool OpenPort();
		bool ClosePort();
		void Purge();
		bool AddDataField(string dataField);
		bool SendCommand();
		string GetExtraField(int fieldNumber);
		void AboutBox();
	}

	// Summary:
	//     Events that the control raises through its connection point.
	public interface IMivolixFPHostControlEvents
	{
		void OnOpen();
		void OnClose();
		void OnAck();
		void OnNack();
		void OnIntermediateAnswer();
		void OnFinalAnswer();
		void OnError();
		void OnWrite(string value);
		void OnRead(string value);
	}

	// Summary:
	//     Serial ports of the control.
	public enum TxCommPort
	{
		DEVICE_COM1 = 1,
		DEVICE_COM2 = 2,
		DEVICE_COM3 = 3,
	}

	// Summary:
	//     Baud rates of the control.
	public enum TxBaudRate
	{
		COMM_BAUD_RATE_11520 = 115200,
	}
}
