using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace TorvaLix
{
	// Summary:
	//     Specifies Fiscal Printer states (values).
	[Guid("F0D4971A-9CA5-4362-B553-CAF0F18AB8C6")]
	public enum TxFiscalState
	{
		// Summary:
		//     Port is closed.
		EFP_S_Close = 0,
		//
		// Summary:
		//     Port is open and idle.
		EFP_S_Idle = 1,
		//
		// Summary:
		//     Port is open and busy.
		EFP_S_Busy = 2,
		OPOS_FPTR_CS_BUSY = EFP_S_Busy,
	}
	
	// Summary:
	//     Specifies error codes returned by command TxFiscal.
	[Guid("83F774D5-B8A2-46EF-95ED-2D8C59DD91BC")]
	public enum TxErrorType
	{
		// Summary:
		//     No error.
		EFP_Success = 0,
		IO_ERROR_NONE = EFP_Success,
		//
		// Summary:
		//     COM port in use by other application.
		EFP_E_ComInUse = 1,
		//
		// Summary:
		//     Incorrect port number.
		EFP_E_InvalidCom = 2,
		//
		// Summary:
		//     Serial port already open.
		EFP_E_ComAlreadyOpen = 3,
		//
		// Summary:
		//     Port already closed.
		EFP_E_ComAlreadyClose = 4,
		//
		// Summary:
		//     Missing required property.
		EFP_E_BadInitialization = 5,
		//
		// Summary:
		//     Port close error.
		EFP_E_ComClose = 6,
		//
		// Summary:
		//     Too many fields are included in the command.
		EFP_E_MaxDataLengthReached = 7,
		//
		// Summary:
		//     Invalid character is included in the field.
		EFP_E_InvalidDataInField = 8,
		//
		// Summary:
		//     Fiscal printer is busy processing another command.
		EFP_E_OperationInProgress = 9,
		//
		// Summary:
		//     There is no data received back from printer.
		EFP_E_WriteError = 10,
		//
		// Summary:
		//     Read timeout error
		EFP_E_ReadTimeOut = 11,
		//
		// Summary:
		//     NAK acknowledgment is received from the printer.
		EFP_E_NackReceived = 12,
		//
		// Summary:
		//     Invalid INDEX value.
		EFP_E_InvalidIndex = 13,
	}
	
	// Summary:
	//     Specifies communication protocol mode (values).
	[Guid("AF63F51A-472E-49EB-8F8B-CF32D4B08607")]
	public enum TxProtocolType
	{
		//
		// Summary:
		//     Compatible Command Set (MIVOLIX CS140II).
		protocol_Compatible = 0,
		//
		// Summary:
		//     Extended Command Set (MIVOLIX FIP).
		protocol_Extended = 1,
		FISCAL_PRINTER_PROTOCOL_ORIGINAL_WITH_DLE_SO = protocol_Compatible,
	}
	
	
}
