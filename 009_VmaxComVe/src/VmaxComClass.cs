/*
 * Wraps a native fiscal-printer library behind a COM-visible class. Every device method follows
 * one pattern: it builds a request with NewMessage and AddMessageField, sends it with
 * SendSerialMessage, polls GetCommunicationState until it leaves PORT_IDLE, and takes
 * GetLastCommError as the status, where 0 means success. Query methods then decode reply fields as
 * NUL-trimmed ASCII into private result structs. The matching read-only Retorno properties return
 * copies of those structs, so a query must run before its property is read. AbrirPuerto opens the
 * serial port through OpenSerialPort and CerrarPuerto closes it; the other methods do not check
 * that the port is open, and all of them share the same static native calls with no locking in
 * this class. Most methods catch exceptions and report them as UNKNOWN_ERROR.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace VmaxComVe
{
	/// <summary>
	/// COM registration: the class Guid, the ComClass triple of class, interface and events ids,
	/// and ClassInterfaceType.None so that COM clients see only _VmaxComClass. These three strings
	/// must stay equal to the ClassId, InterfaceId and EventsId constants declared further down.
	/// </summary>
	[Guid("80c0eec6-538f-4da1-870a-9943ef4de65c")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComClass("80c0eec6-538f-4da1-870a-9943ef4de65c", "50794679-686e-46c0-9d1a-64172e3da0de", "43d7daab-a587-439f-b9f0-460733fb705a")]
	public class VmaxComClass : VmaxComClass._VmaxComClass
	{
		/// <summary>
		/// Dispatch interface that COM clients bind to. Each DispId fixes the member id that
		/// late-bound callers use, so renumbering or reusing an id breaks compiled clients, and new
		/// members need ids above 79. Each property getter repeats its property's DispId.
		/// </summary>
		[Guid("50794679-686e-46c0-9d1a-64172e3da0de")]
		[ComVisible(true)]
		public interface _VmaxComClass
		{
			/// <summary>
			/// Properties 1 to 19 only return values stored by the last matching query or document
			/// method; reading them does not talk to the device.
			/// </summary>
			[DispId(1)]
			VmaxComClass.stRetornoStatus RetornoObtenerEstado { [DispId(1)] get; }

			[DispId(2)]
			VmaxComClass.stRetornoStatusImpresora RetornoStatusImpresora { [DispId(2)] get; }

			[DispId(3)]
			VmaxComClass.stRetornoObtenerVersionFirmware RetornoVersionFirmware { [DispId(3)] get; }

			[DispId(4)]
			VmaxComClass.stRetornoObtenerCaracteristicasFirmware RetornoObtenerCaracteristicasFirmware { [DispId(4)] get; }

			[DispId(5)]
			VmaxComClass.stRetornoObtenerDatosSerializacion RetornoObtenerDatosSerializacion { [DispId(5)] get; }

			[DispId(6)]
			VmaxComClass.stRetornoObtenerFechaHora RetornoObtenerFechaHora { [DispId(6)] get; }

			[DispId(7)]
			VmaxComClass.stRetornoObtenerDatosFiscalizacion RetornoObtenerDatosFiscalizacion { [DispId(7)] get; }

			[DispId(8)]
			VmaxComClass.stRetornoAbrirFactura RetornoAbrirFactura { [DispId(8)] get; }

			[DispId(9)]
			VmaxComClass.stRetornoMF RetornoMF { [DispId(9)] get; }

			[DispId(10)]
			VmaxComClass.stRetornoMF2 RetornoMF2 { [DispId(10)] get; }

			[DispId(11)]
			VmaxComClass.stRetornoMI RetornoMI { [DispId(11)] get; }

			[DispId(12)]
			VmaxComClass.stRetornoContadores RetornoContadores { [DispId(12)] get; }

			[DispId(13)]
			VmaxComClass.stRetornoSubtotal RetornoSubtotal { [DispId(13)] get; }

			[DispId(14)]
			VmaxComClass.stRetornoObtenerInfoVcom RetornoObtenerInfoVcom { [DispId(14)] get; }

			[DispId(15)]
			VmaxComClass.stRetornoObtenerInfoRed RetornoObtenerInfoRed { [DispId(15)] get; }

			[DispId(16)]
			VmaxComClass.stRetornoObtenerEstadoConexion RetornoObtenerEstadoConexion { [DispId(16)] get; }

			[DispId(17)]
			VmaxComClass.stRetornoObtenerUrl RetornoObtenerUrl { [DispId(17)] get; }

			[DispId(18)]
			VmaxComClass.stRetornoObtenerListaRedes RetornoObtenerListaRedes { [DispId(18)] get; }

			[DispId(19)]
			VmaxComClass.stRetornoSubtotalIT RetornoSubtotalIT { [DispId(19)] get; }

			/// <summary>
			/// Members from id 20 on perform device exchanges or local setup; most return the
			/// status code, where 0 is success.
			/// </summary>
			[DispId(20)]
			void GetVersion(ref string sVersion);

			[DispId(21)]
			bool VersionNetFrameWork(ref string sVersion);

			[DispId(22)]
			uint AbrirPuerto(string sPort);

			[DispId(23)]
			uint CerrarPuerto();

			[DispId(24)]
			uint ObtenerEstado();

			[DispId(25)]
			uint ObtenerEstadoImpresora();

			[DispId(26)]
			uint ObtenerVersionFirmware();

			[DispId(27)]
			uint ObtenerCaracteristicasFirmware();

			[DispId(28)]
			uint ObtenerDatosSerializacion();

			[DispId(29)]
			uint ConfigurarFechaHora(string sFecha, string sHora);

			[DispId(30)]
			uint ObtenerFechaHora();

			[DispId(31)]
			uint ObtenerAnchoCarro();

			[DispId(32)]
			uint ConfigurarDatosFiscalizacion(string sRazonSocialContribuyente, string sDireccionFiscalContribuyente, string sRifContribuyente, ushort usTasa1, ushort usTasa2, ushort usTasa3, uint uiKey = 0U);

			[DispId(33)]
			uint ConfigurarRif(string sRifContribuyente, uint uiKey = 0U);

			[DispId(34)]
			uint ObtenerDatosFiscalizacion();

			[DispId(35)]
			uint ConfigurarLineasEncabezado(ushort usNumLinea, string sTexto);

			[DispId(36)]
			uint ObtenerLineasEncabezado(ushort usNumLinea);

			[DispId(37)]
			uint ConfigurarLineasCola(ushort usNumLinea, string sTexto);

			[DispId(38)]
			uint ObtenerLineasCola(ushort usNumLinea);

			[DispId(39)]
			uint ConfigurarFuente(byte bFuente, byte bAnchoCarro = 0, byte bTamPapel = 0);

			[DispId(40)]
			uint ObtenerFuente();

			[DispId(41)]
			uint ObtenerInfoSD();

			[DispId(42)]
			uint Reset();

			[DispId(43)]
			uint AvanzarLinea();

			[DispId(44)]
			uint AbrirCajonDinero(byte bCajon);

			[DispId(45)]
			uint AbrirCF(string sRazonSocial, string sRif, string sTipo, string sNCD, string SMaquina, string sFecha, string sHora, int iCw = 40);

			/// <summary>
			/// iCW is the column width used to split sDescripcion into printed lines; it defaults
			/// to 40.
			/// </summary>
			[DispId(46)]
			uint Item(string sDescripcion, string sCantidad, string sPrecio, string sImpuesto, string sTipo, int iCW = 40);

			[DispId(47)]
			uint ItemDesc(string sDescripcion, string sCantidad, string sPrecio, string sImpuesto, string sTipo, int iCW = 40);

			[DispId(48)]
			uint ItemDev(string sDescripcion, string sCantidad, string sPrecio, string sImpuesto, string sTipo, int iCW = 40);

			[DispId(49)]
			uint Subtotal();

			[DispId(50)]
			uint SubtotalT_sinRetorno(string sMontoPago);

			[DispId(51)]
			uint SubtotalT(string sMontoPago);

			[DispId(52)]
			uint DescuentoCF(string sDescripcion, string sMontoE, string sMontoG, string sMontoR, string sMontoA, string sMontoP = "");

			[DispId(53)]
			uint RecargoCF(string sDescripcion, string sMontoE, string sMontoG, string sMontoR, string sMontoA, string sMontoP = "");

			/// <summary>
			/// PagoCF and several later members return ushort rather than uint; their
			/// implementations narrow the native status with a checked cast.
			/// </summary>
			[DispId(54)]
			ushort PagoCF(string sMontoPago, string sDescripcionPago, int sTipo);

			[DispId(55)]
			uint Cancelar();

			[DispId(56)]
			uint Cerrar();

			[DispId(57)]
			uint ReimprimirDocumento(string sTipo, string sNumero);

			[DispId(58)]
			uint AbrirDNF();

			[DispId(59)]
			uint CerrarDNF();

			[DispId(60)]
			uint TextoNoFiscal(string sLinea);

			[DispId(61)]
			uint TextoNoFiscalEnriquecido(string lineaComen, bool m_bNegrita, bool m_bDobleAlto, bool m_bDobleAncho, bool m_bSubrayado, bool m_bReducido, bool m_bCodigoBarra, ushort nTipoCodigoBarra, string m_strAlto, string m_nAncho, ushort m_nImprime);

			[DispId(62)]
			uint AbrirGavetaDinero(string sOption = "0");

			[DispId(63)]
			uint ReporteX();

			[DispId(64)]
			uint ReporteZ();

			[DispId(65)]
			uint ReporteMfNumZ(string sNumZini, string sNumZfin);

			[DispId(66)]
			uint ReporteMfFecha(string sFechaZini, string sFechaZfin);

			[DispId(67)]
			ushort ObtenerReporteMf(string sNumZ);

			[DispId(68)]
			ushort ObtenerReporteMf2(string sNumZ);

			[DispId(69)]
			uint ObtenerReporteInformativo();

			[DispId(70)]
			ushort ObtenerContadores();

			[DispId(71)]
			ushort ObtenerInfoVcom();

			[DispId(72)]
			ushort ObtenerInfoRed();

			[DispId(73)]
			ushort ObtenerEstadoConexion();

			[DispId(74)]
			ushort EstablecerRedInalambrica(string sSsid, string sPassw);

			[DispId(75)]
			ushort ObtenerUrl();

			[DispId(76)]
			ushort ObtenerListaRedes();

			[DispId(77)]
			ushort EstablecerUrl(string sUrl);

			[DispId(78)]
			ushort EstablecerClave(string sKey);

			/// <summary>
			/// Typed as object rather than string because the implementation reads a Length member
			/// late-bound, so the argument must expose Length.
			/// </summary>
			[DispId(79)]
			ushort ActualizarFw(object sFwName);
		}

		/// <summary>
		/// Filled by ObtenerEstado from eight raw reply bytes. The byte members keep the device
		/// values unchanged; only sStatusFiscal is converted to digit text.
		/// </summary>
		public struct stRetornoStatus
		{
			public string sStatusFiscal;
			public byte bCK_STI;
			public byte bCK_STV;
			public byte bCK_IMP;
			public byte bCK_PRT;
			public byte bCK_INT;
			public byte bCK_SI2;
			public byte bCK_VAL;
		}

		/// <summary>
		/// Filled by ObtenerEstadoImpresora with the trimmed first reply field.
		/// </summary>
		public struct stRetornoStatusImpresora
		{
			public string sStatus;
		}

		public struct stRetornoObtenerVersionFirmware
		{
			public string sVersionFw;
		}

		/// <summary>
		/// Filled by ObtenerCaracteristicasFirmware from reply fields 1 to 10 in declaration order.
		/// A numeric field that fails to parse becomes 0, and a field reported with zero length
		/// leaves the earlier value.
		/// </summary>
		public struct stRetornoObtenerCaracteristicasFirmware
		{
			public string sIdPais;
			public ushort usVersionFwH;
			public ushort usVersionFwL;
			public string sMarca;
			public string sModelo;
			public ushort usIdMecanismo;
			public uint uiCapacidadMf;
			public uint uiCapacidadMa;
			/// <summary>
			/// Declared uint but parsed with Convert.ToUInt16, so a reply above 65535 raises
			/// OverflowException and the member is set to 0.
			/// </summary>
			public uint usCapacidadRestanteMf;
			public string sCapacidadRestanteMa;
		}

		/// <summary>
		/// Filled by ObtenerDatosSerializacion. Reply field 4 goes to sSerialMa and field 5 to
		/// sSerialMf, the reverse of the order declared here.
		/// </summary>
		public struct stRetornoObtenerDatosSerializacion
		{
			public string sSerialFiscal;
			public string sSerialPrinter;
			public string sSerialKit;
			public string sSerialMf;
			public string sSerialMa;
		}

		/// <summary>
		/// Filled by ObtenerFechaHora: sFecha is the first 8 characters and sHora the last 4 of a
		/// single reply field.
		/// </summary>
		public struct stRetornoObtenerFechaHora
		{
			public string sFecha;
			public string sHora;
		}

		/// <summary>
		/// Filled by ObtenerAnchoCarro; uiCW is 0 when the reply is not an unsigned integer.
		/// </summary>
		public struct stRetornoObtenerAnchoCarro
		{
			public uint uiCW;
		}

		/// <summary>
		/// Filled by ObtenerDatosFiscalizacion from reply fields 1 to 6.
		/// ConfigurarDatosFiscalizacion accepts the same values but sends nothing.
		/// </summary>
		public struct stRetornoObtenerDatosFiscalizacion
		{
			public string sRazonSocialContribuyente;
			public string sDireccionFiscalContribuyente;
			public string sRifContribuyente;
			public ushort usTasa1;
			public ushort usTasa2;
			public ushort usTasa3;
		}

		/// <summary>
		/// One shape shared by the header and trailer line queries, which store their results in
		/// two separate fields.
		/// </summary>
		public struct stRetornoObtenerLineas
		{
			public string sLinea;
		}

		/// <summary>
		/// Filled by ObtenerInfoSD by cutting one reply field at the fixed offsets 0, 10, 26, 30
		/// and 33.
		/// </summary>
		public struct stRetornoObtenerInfoSD
		{
			public string sSerial;
			public string sRif;
			public uint uiID;
			public uint uiEspacio;
			public string sTamaño;
		}

		/// <summary>
		/// Filled by AbrirCF from a reply shaped number*number. It is left unchanged when the '*'
		/// is missing or is the first character.
		/// </summary>
		public struct stRetornoAbrirFactura
		{
			public uint uiNumeroFactura;
			public uint uiUltNumeroCancelado;
		}

		/// <summary>
		/// Filled by ObtenerReporteMf from one '*'-separated reply. Amounts arrive as whole numbers
		/// in uint members, so a reply amount containing a decimal point fails to parse. The block
		/// from uiTotPercibidoFc on is parsed only when text remains after sFechaHoraActual.
		/// </summary>
		public struct stRetornoMF
		{
			public uint uiUltNumZ;
			public string sFechaHoraUltNumZ;
			public uint uiTotVenta_E;
			public uint uiTotVenta_G;
			public uint uiTotVenta_R;
			public uint uiTotVenta_A;
			public uint uiTotDev_E;
			public uint uiTotDev_G;
			public uint uiTotDev_R;
			public uint uiTotDev_A;
			public uint uiTotDes_E;
			public uint uiTotDes_G;
			public uint uiTotDes_R;
			public uint uiTotDes_A;
			public double llTotVenta_E;
			public double llTotVenta_G;
			public double llTotVenta_R;
			public double llTotVenta_A;
			public double llTotDev_E;
			public double llTotDev_G;
			public double llTotDev_R;
			public double llTotDev_A;
			public double llTotDes_E;
			public double llTotDes_G;
			public double llTotDes_R;
			public double llTotDes_A;
			public int uiAlicuota_G;
			public int uiAlicuota_R;
			public int uiAlicuota_A;
			public uint uiTotalFacturasEmitidas;
			public string sFechaHoraUltFactura;
			public uint uiTotalFacturasDiarias;
			public uint uiTotalNCDiarias;
			public uint uiNumDecimales;
			public string sAbreviacionMoneda;
			public string sSerial;
			public string sFechaHoraActual;
			public uint uiTotPercibidoFc;
			public uint uiTotPercibidoNc;
			public uint uiPagoDivisas;
			public double llTasaIGTF;
			public double llBaseIGTFFactura;
			public double llImpuestoIGTFFactura;
			public double llBaseIGTFNC;
			public double llImpuestoIGTFNC;
		}

		/// <summary>
		/// Filled by ObtenerReporteMf2. sData keeps the raw reply, and money members are reply
		/// integers divided by 100. uiNumDecimales and sAbreviacionMoneda are set to fixed values
		/// rather than read from the reply.
		/// </summary>
		public struct stRetornoMF2
		{
			public string sData;
			public uint uiUltNumZ;
			public string sFechaHoraUltNumZ;
			public double llBiVenta_E;
			public double llBiVenta_G;
			public double llBiVenta_R;
			public double llBiVenta_A;
			public double llIvaVenta_G;
			public double llIvaVenta_R;
			public double llIvaVenta_A;
			public double llBiDev_E;
			public double llBiDev_G;
			public double llBiDev_R;
			public double llBiDev_A;
			public double llIvaDev_G;
			public double llIvaDev_R;
			public double llIvaDev_A;
			public double llBiDes_E;
			public double llBiDes_G;
			public double llBiDes_R;
			public double llBiDes_A;
			public double llIvaDes_G;
			public double llIvaDes_R;
			public double llIvaDes_A;
			public double llAlicuota_G;
			public double llAlicuota_R;
			public double llAlicuota_A;
			public uint uiTotalFacturasEmitidas;
			public string sFechaHoraUltFactura;
			public uint uiTotalFacturasDiarias;
			public uint uiUltimoNf;
			public uint uiTotalNfDiarias;
			public string sFechaHoraUltNf;
			public uint uiTotalFacturasAnulDiarias;
			public uint uiUltimaFacturaAnulada;
			public uint uiTotalNcDiarias;
			public uint uiTotalNcEmitidas;
			public string sFechaHoraUltNc;
			public uint uiTotalNcAnulDiarias;
			public uint uiUltimaNcAnulada;
			public uint uiTotalRmf;
			public uint uiUltimoRmf;
			public string sFechaHoraUltRmf;
			public uint uiNumDecimales;
			public string sAbreviacionMoneda;
			public string sSerial;
			public string sFechaHoraActual;
			public double llTotPercibidoFc;
			public double llTotPercibidoNc;
			public double llPagoDivisas;
			public string sEstadoEnvio;
			public double llTasaIGTF;
			public double llBaseIGTFFactura;
			public double llImpuestoIGTFFactura;
			public double llBaseIGTFNC;
			public double llImpuestoIGTFNC;
		}

		/// <summary>
		/// Filled by ObtenerReporteInformativo from fixed-width slices plus three '*'-terminated
		/// rates. sTasaIGTF stays unchanged when the reply ends right after the 4-character time.
		/// </summary>
		public struct stRetornoMI
		{
			public string sDescriptorOrganismoHacienda;
			public string sRif;
			public uint sTasa_1;
			public uint sTasa_2;
			public uint sTasa_3;
			public uint sNumDecimales;
			public string sDescMoneda;
			public string sAbreviacionMoneda;
			public string sMetodoImpuesto;
			public string sSerial;
			public string sFecha;
			public string sHora;
			public string sTasaIGTF;
		}

		/// <summary>
		/// Filled by ObtenerContadores from four '*'-separated counters.
		/// </summary>
		public struct stRetornoContadores
		{
			public uint uiUltFacturaAbierta;
			public uint uiUltFacturaAnulada;
			public uint uiUltNCAbierta;
			public uint uiUltNCAnulada;
		}

		/// <summary>
		/// Written by both Subtotal and SubtotalT_sinRetorno, and each zeroes it before sending.
		/// uiSubtotal stays 0 when llSubtotal exceeds uint.MaxValue.
		/// </summary>
		public struct stRetornoSubtotal
		{
			public uint uiSubtotal;
			public double llSubtotal;
		}

		/// <summary>
		/// Filled by SubtotalT from reply fields 1 to 11, in exactly the order the members are
		/// declared here. All members are zeroed before the request.
		/// </summary>
		public struct stRetornoSubtotalIT
		{
			public double llSubtotal;
			public double llTotVenta_E;
			public double llTotVenta_G;
			public double llTotAlicuotaG;
			public double llTotVenta_R;
			public double llTotAlicuotaR;
			public double llTotVenta_A;
			public double llTotAlicuotaA;
			public double llTotVenta_P;
			public uint uiCantidadItems;
			public double llTotIGTF;
		}

		/// <summary>
		/// Filled by ObtenerInfoVcom. ObtenerUrl and EstablecerUrl read sModelo back from it to
		/// choose how the URL is laid out.
		/// </summary>
		public struct stRetornoObtenerInfoVcom
		{
			public string sModelo;
			public string sVersion;
			public string sTerminalId;
			public string sMacAddr;
		}

		/// <summary>
		/// Filled by ObtenerInfoRed; sSignalQty holds a label chosen from the numeric signal value,
		/// not the number itself.
		/// </summary>
		public struct stRetornoObtenerInfoRed
		{
			public string sIpAddress;
			public string sSsid;
			public string sSignalQty;
		}

		/// <summary>
		/// Set by ObtenerEstadoConexion to CONNECTED or DISCONNECTED from the exchange status
		/// alone; no reply field is read.
		/// </summary>
		public struct stRetornoObtenerEstadoConexion
		{
			public string sEstado;
		}

		/// <summary>
		/// Filled by ObtenerUrl, either from a single field or assembled from separate host, path
		/// and port fields.
		/// </summary>
		public struct stRetornoObtenerUrl
		{
			public string sUrl;
		}

		/// <summary>
		/// Filled by ObtenerListaRedes with the whole received frame, minus framing control
		/// characters and NULs.
		/// </summary>
		public struct stRetornoObtenerListaRedes
		{
			public string sListaRedes;
		}

		/// <summary>
		/// Version constants. GetVersion repeats the same values in a string literal instead of
		/// reading these constants, so both places must change together.
		/// </summary>
		private const string CLASS_VERSION_H = "1";

		private const string CLASS_VERSION_L = "10";

		private const string CLASS_NAME = "VMAXCOM.DLL";

		private const string CLASS_COUNTRY_CODE = "058";

		/// <summary>
		/// Control characters given by their ASCII values. ObtenerListaRedes strips the STX, ETX
		/// and ACK values from received text, but it uses literals rather than these constants.
		/// </summary>
		private const char STX = '\u0002';

		private const char ETX = '\u0003';

		private const char ACK = '\u0006';

		private const char NAK = '\u0015';

		private const char ESC = '\u001b';

		private const char FS = '\u001c';

		/// <summary>
		/// Status codes handed back to callers. SUCCESS is 0; INVALID_PARAM, INVALID_FUNCTION and
		/// UNKNOWN_ERROR are produced by this class itself, and other nonzero codes come from the
		/// native calls.
		/// </summary>
		private const uint SUCCESS = 0U;

		private const uint INVALID_RESP_LENGTH = 4097U;

		private const uint INVALID_PARAM = 4098U;

		private const uint INVALID_FUNCTION = 65534U;

		private const uint UNKNOWN_ERROR = 65535U;

		/// <summary>
		/// Every polling loop keeps calling GetCommunicationState while it returns this value. The
		/// loops have no delay and no managed time limit; they end only when the native state
		/// changes.
		/// </summary>
		private const uint PORT_IDLE = 2U;

		/// <summary>
		/// Public copies of the COM ids. They must match the strings in the Guid and ComClass
		/// attributes on the class and the interface.
		/// </summary>
		public const string ClassId = "80c0eec6-538f-4da1-870a-9943ef4de65c";

		public const string InterfaceId = "50794679-686e-46c0-9d1a-64172e3da0de";

		public const string EventsId = "43d7daab-a587-439f-b9f0-460733fb705a";

		/// <summary>
		/// Last results of each query. The matching method overwrites them member by member, and
		/// the Retorno properties return them by value. Most methods do not reset their struct
		/// first, so members a reply does not fill keep their previous values.
		/// </summary>
		private VmaxComClass.stRetornoStatus pRetornoStatus;
		private VmaxComClass.stRetornoStatusImpresora pRetornoStatusImpresora;
		private VmaxComClass.stRetornoObtenerVersionFirmware pRetornoObtenerVersionFirmware;
		private VmaxComClass.stRetornoObtenerCaracteristicasFirmware pRetornoObtenerCaracteristicasFirmware;
		private VmaxComClass.stRetornoObtenerDatosSerializacion pRetornoObtenerDatosSerializacion;
		private VmaxComClass.stRetornoObtenerFechaHora pRetornoObtenerFechaHora;
		private VmaxComClass.stRetornoObtenerAnchoCarro pRetornoObtenerAnchoCarro;
		private VmaxComClass.stRetornoObtenerDatosFiscalizacion pRetornoObtenerDatosFiscalizacion;
		/// <summary>
		/// Header and trailer lines use the same struct type but separate fields, so one query does
		/// not overwrite the other's result.
		/// </summary>
		private VmaxComClass.stRetornoObtenerLineas pRetornoObtenerLineasEncabezado;
		private VmaxComClass.stRetornoObtenerLineas pRetornoObtenerLineasCola;
		private VmaxComClass.stRetornoObtenerInfoSD pRetornoObtenerInfoSD;
		private VmaxComClass.stRetornoAbrirFactura pRetornoAbrirFactura;
		private VmaxComClass.stRetornoMF pRetornoMF;
		private VmaxComClass.stRetornoMF2 pRetornoMF2;
		private VmaxComClass.stRetornoMI pRetornoMI;
		private VmaxComClass.stRetornoContadores pRetornoContadores;
		private VmaxComClass.stRetornoSubtotal pRetornoSubtotal;
		private VmaxComClass.stRetornoObtenerInfoVcom pRetornoObtenerInfoVcom;
		private VmaxComClass.stRetornoObtenerInfoRed pRetornoObtenerInfoRed;
		private VmaxComClass.stRetornoObtenerEstadoConexion pRetornoObtenerEstadoConexion;
		private VmaxComClass.stRetornoObtenerUrl pRetornoObtenerUrl;
		private VmaxComClass.stRetornoObtenerListaRedes pRetornoObtenerListaRedes;
		private VmaxComClass.stRetornoSubtotalIT pRetornoSubtotalIT;

		/// <summary>
		/// Native entry points. VBByRefStr passes a string by reference as a writable ANSI buffer,
		/// so callers preallocate the text length the native side may fill, as GetVersion does with
		/// 100 spaces.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "GetApiVersion", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern void GetApiVersion([MarshalAs(UnmanagedType.VBByRefStr)] ref string szVersion);

		[DllImport("vmax3fpi.dll", EntryPoint = "OpenSerialPort", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint OpenSerialPort(ushort wSerialPort, uint dwBaudRate);

		[DllImport("vmax3fpi.dll", EntryPoint = "CloseSerialPort", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint CloseSerialPort();

		/// <summary>
		/// Starts the request that AddMessageField and AddFieldSeparator append to; every message
		/// built in this class begins with this call.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "NewMessage", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern void NewMessage();

		/// <summary>
		/// The second argument carries the intended field width. Call sites pass fixed widths such
		/// as 1, 2, 8, 12, 14 or 20, or the string's own length.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "AddMessageField", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint AddMessageField([MarshalAs(UnmanagedType.VBByRefStr)] ref string szField, uint lFieldLength);

		[DllImport("vmax3fpi.dll", EntryPoint = "AddFieldSeparator", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint AddFieldSeparator();

		/// <summary>
		/// Every call site passes its own timeout argument, from 0 for the memory-report ranges up
		/// to 150000 for reprints. The declared default of 500 equals the value most simple queries
		/// pass.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "SendSerialMessage", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint SendSerialMessage(int timeout = 500);

		/// <summary>
		/// Polled after each send until it stops returning PORT_IDLE; GetLastCommError then
		/// supplies the status that the methods return.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "GetCommunicationState", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint GetCommunicationState();

		[DllImport("vmax3fpi.dll", EntryPoint = "GetLastCommError", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint GetLastCommError();

		/// <summary>
		/// Call sites pass a zeroed byte array, a length variable and a 1-based field index. They
		/// then decode the array as ASCII, trim NULs, and in some places test the returned length
		/// for zero.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "GetResponseField", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint GetResponseField(byte[] szField, ref uint lFieldLength, uint lAnswerField);

		/// <summary>
		/// Used only by ObtenerEstado, which asks for 8 bytes starting at index 1.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "GetResponseBytes", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint GetResponseBytes(byte[] szField, uint lIndex, uint lLength);

		[DllImport("vmax3fpi.dll", EntryPoint = "GetSentFrame", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint GetSentFrame(byte[] szFrame, ref uint lFrameLength);

		/// <summary>
		/// Used only by ObtenerListaRedes, which takes the full received frame instead of a parsed
		/// field.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "GetReceivedFrame", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern uint GetReceivedFrame(byte[] szFrame, ref uint lFrameLength);

		[DllImport("vmax3fpi.dll", EntryPoint = "CheckRegistryKeyExistance", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern bool CheckRegistryKeyExistance([MarshalAs(UnmanagedType.VBByRefStr)] ref string szVersion);

		/// <summary>
		/// Used by the header and trailer setters to map sTexto into a same-length output buffer
		/// before it is sent.
		/// </summary>
		[DllImport("vmax3fpi.dll", EntryPoint = "CharSubstitution", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern void CharSubstitution([MarshalAs(UnmanagedType.VBByRefStr)] ref string szInString, [MarshalAs(UnmanagedType.VBByRefStr)] ref string szOutString);

		[DllImport("vmax3fpi.dll", EntryPoint = "Fletcher16", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
		private static extern ushort Fletcher16([MarshalAs(UnmanagedType.VBByRefStr)] ref string szField, uint lFieldLength, [MarshalAs(UnmanagedType.VBByRefStr)] ref string parm);

		/// <summary>
		/// Each Retorno property returns its stored struct by value. The caller gets a snapshot
		/// that later queries do not change, and editing that copy does not write back into this
		/// object.
		/// </summary>
		public VmaxComClass.stRetornoStatus RetornoObtenerEstado
		{
			get
			{
				return this.pRetornoStatus;
			}
		}

		public VmaxComClass.stRetornoStatusImpresora RetornoStatusImpresora
		{
			get
			{
				return this.pRetornoStatusImpresora;
			}
		}

		public VmaxComClass.stRetornoObtenerVersionFirmware RetornoVersionFirmware
		{
			get
			{
				return this.pRetornoObtenerVersionFirmware;
			}
		}

		public VmaxComClass.stRetornoObtenerCaracteristicasFirmware RetornoObtenerCaracteristicasFirmware
		{
			get
			{
				return this.pRetornoObtenerCaracteristicasFirmware;
			}
		}

		public VmaxComClass.stRetornoObtenerDatosSerializacion RetornoObtenerDatosSerializacion
		{
			get
			{
				return this.pRetornoObtenerDatosSerializacion;
			}
		}

		public VmaxComClass.stRetornoObtenerFechaHora RetornoObtenerFechaHora
		{
			get
			{
				return this.pRetornoObtenerFechaHora;
			}
		}

		public VmaxComClass.stRetornoObtenerDatosFiscalizacion RetornoObtenerDatosFiscalizacion
		{
			get
			{
				return this.pRetornoObtenerDatosFiscalizacion;
			}
		}

		public VmaxComClass.stRetornoAbrirFactura RetornoAbrirFactura
		{
			get
			{
				return this.pRetornoAbrirFactura;
			}
		}

		public VmaxComClass.stRetornoMF RetornoMF
		{
			get
			{
				return this.pRetornoMF;
			}
		}

		public VmaxComClass.stRetornoMF2 RetornoMF2
		{
			get
			{
				return this.pRetornoMF2;
			}
		}

		public VmaxComClass.stRetornoMI RetornoMI
		{
			get
			{
				return this.pRetornoMI;
			}
		}

		public VmaxComClass.stRetornoContadores RetornoContadores
		{
			get
			{
				return this.pRetornoContadores;
			}
		}

		public VmaxComClass.stRetornoSubtotal RetornoSubtotal
		{
			get
			{
				return this.pRetornoSubtotal;
			}
		}

		public VmaxComClass.stRetornoObtenerInfoVcom RetornoObtenerInfoVcom
		{
			get
			{
				return this.pRetornoObtenerInfoVcom;
			}
		}

		public VmaxComClass.stRetornoObtenerInfoRed RetornoObtenerInfoRed
		{
			get
			{
				return this.pRetornoObtenerInfoRed;
			}
		}

		public VmaxComClass.stRetornoObtenerEstadoConexion RetornoObtenerEstadoConexion
		{
			get
			{
				return this.pRetornoObtenerEstadoConexion;
			}
		}

		public VmaxComClass.stRetornoObtenerUrl RetornoObtenerUrl
		{
			get
			{
				return this.pRetornoObtenerUrl;
			}
		}

		public VmaxComClass.stRetornoObtenerListaRedes RetornoObtenerListaRedes
		{
			get
			{
				return this.pRetornoObtenerListaRedes;
			}
		}

		public VmaxComClass.stRetornoSubtotalIT RetornoSubtotalIT
		{
			get
			{
				return this.pRetornoSubtotalIT;
			}
		}

		public void GetVersion(ref string sVersion)
		{
			// The 100 spaces give the native call a writable buffer; RTrim then drops whatever
			// padding it left unused.
			string apiVersion = Strings.Space(100);
			VmaxComClass.GetApiVersion(ref apiVersion);
			apiVersion = Strings.RTrim(apiVersion);
			// The prefix literal joins CLASS_NAME, CLASS_VERSION_H, CLASS_VERSION_L and
			// CLASS_COUNTRY_CODE as name vH.L.country, followed by the native API version.
			sVersion = "VMAXCOM.DLL v1.10.058 " + apiVersion;
		}

		public bool VersionNetFrameWork(ref string sVersion)
		{
			// Passes sVersion by reference to the native registry check and returns its boolean.
			// Text written back by the native side replaces the caller's string.
			return VmaxComClass.CheckRegistryKeyExistance(ref sVersion);
		}

		public uint AbrirPuerto(string sPort)
		{
			// Empty text returns INVALID_PARAM. VB string comparison treats null as empty, so null
			// also returns INVALID_PARAM.
			if (Operators.CompareString(sPort, "", false) == 0)
			{
				return INVALID_PARAM;
			}
			uint result;
			try
			{
				ushort wSerialPort;
				// Accepts COMn in any letter case or a bare number: COM3 and com3 both give 3, and
				// 7 gives 7. Text that is neither returns INVALID_PARAM.
				if (Operators.CompareString(Strings.Left(sPort, 3).ToUpper(), "COM", false) == 0)
				{
					// Remove drops the three prefix letters. COM on its own leaves empty text,
					// which makes ToUInt16 throw and ends as UNKNOWN_ERROR.
					wSerialPort = Convert.ToUInt16(sPort.Remove(0, 3));
				}
				else if (Versioned.IsNumeric(sPort))
				{
					// IsNumeric accepts text such as 3.5 that ToUInt16 rejects. That exception,
					// like an overflow above 65535, ends as UNKNOWN_ERROR.
					wSerialPort = Convert.ToUInt16(sPort);
				}
				else
				{
					return INVALID_PARAM;
				}
				// The baud rate is fixed at 9600, and the native return value is passed through
				// unchanged.
				result = VmaxComClass.OpenSerialPort(wSerialPort, 9600U);
			}
			catch (Exception ex)
			{
				// Records the exception for VB's Err object and clears it again at once, so the
				// UNKNOWN_ERROR return is the only trace left; the same pattern closes nearly
				// every method.
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint CerrarPuerto()
		{
			uint result;
			try
			{
				// Returns the native close status as it is; only a managed exception during the
				// call maps to UNKNOWN_ERROR.
				result = VmaxComClass.CloseSerialPort();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerEstado()
		{
			uint result;
			// Ten bytes leave room for the eight status bytes read below.
			byte[] buffer = new byte[10];
			try
			{
				// The request is the single character '_' with no parameters.
				VmaxComClass.NewMessage();
				string szField = "_";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					// A send failure returns at once, leaving the pRetornoStatus values from the
					// previous call in place.
					return result;
				}
				// Busy-waits on the native state. This loop is repeated in every exchange and ends
				// only when the state moves off PORT_IDLE.
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				// The final status comes from GetLastCommError, not from the state value that
				// ended the loop.
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					// Buffer bytes 0 to 5 map to the first six byte members, byte 6 becomes
					// sStatusFiscal, and byte 7 goes to bCK_VAL.
					VmaxComClass.GetResponseBytes(buffer, 1U, 8U);
					this.pRetornoStatus.bCK_STI = buffer[0];
					this.pRetornoStatus.bCK_STV = buffer[1];
					this.pRetornoStatus.bCK_IMP = buffer[2];
					this.pRetornoStatus.bCK_PRT = buffer[3];
					this.pRetornoStatus.bCK_INT = buffer[4];
					this.pRetornoStatus.bCK_SI2 = buffer[5];
					// Subtracting 48 turns an ASCII digit into its value: byte 50, the character
					// '2', gives the text "2". A non-digit byte yields some other number, which
					// may be negative.
					this.pRetornoStatus.sStatusFiscal = Conversions.ToString(checked((int)(buffer[6] - 48)));
					this.pRetornoStatus.bCK_VAL = buffer[7];
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerEstadoImpresora()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[9];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "e";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Trim(new char[1]) strips the NUL characters that fill the rest of the zeroed
					// buffer, and Strings.Trim then strips spaces. Every text field in the class
					// is decoded with these two steps.
					this.pRetornoStatusImpresora.sStatus = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerVersionFirmware()
		{
			uint length = 0U;
			uint result;
			// Field 1 is decoded from an 11-byte buffer and stored with NULs and spaces trimmed.
			byte[] buffer = new byte[11];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "c";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					this.pRetornoObtenerVersionFirmware.sVersionFw = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerCaracteristicasFirmware()
		{
			uint length = 0U;
			uint result;
			// One 257-byte buffer is reused for all ten fields, and only its first 256 bytes are
			// cleared between reads.
			byte[] buffer = new byte[257];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "!";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// A field is stored only when the native call reports a nonzero length, so an
					// empty field keeps the member's earlier value.
					if (length > 0U)
					{
						this.pRetornoObtenerCaracteristicasFirmware.sIdPais = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
					// Clearing before the next read stops a shorter field from carrying the tail
					// of the longer field read before it.
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 2U);
					if (length > 0U)
					{
						// Each numeric field has its own try, so one bad value sets only that
						// member to 0 and the remaining fields are still read.
						try
						{
							this.pRetornoObtenerCaracteristicasFirmware.usVersionFwH = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerCaracteristicasFirmware.usVersionFwH = 0;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 3U);
					if (length > 0U)
					{
						try
						{
							this.pRetornoObtenerCaracteristicasFirmware.usVersionFwL = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerCaracteristicasFirmware.usVersionFwL = 0;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 4U);
					if (length > 0U)
					{
						this.pRetornoObtenerCaracteristicasFirmware.sMarca = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 5U);
					if (length > 0U)
					{
						this.pRetornoObtenerCaracteristicasFirmware.sModelo = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 6U);
					if (length > 0U)
					{
						try
						{
							this.pRetornoObtenerCaracteristicasFirmware.usIdMecanismo = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerCaracteristicasFirmware.usIdMecanismo = 0;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 7U);
					if (length > 0U)
					{
						try
						{
							// Both capacity fields are parsed as 32-bit unsigned values.
							this.pRetornoObtenerCaracteristicasFirmware.uiCapacidadMf = Convert.ToUInt32(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerCaracteristicasFirmware.uiCapacidadMf = 0U;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 8U);
					if (length > 0U)
					{
						try
						{
							this.pRetornoObtenerCaracteristicasFirmware.uiCapacidadMa = Convert.ToUInt32(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerCaracteristicasFirmware.uiCapacidadMa = 0U;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 9U);
					if (length > 0U)
					{
						try
						{
							// Parsed with ToUInt16 although the member is uint, so values above
							// 65535 also land in the catch and become 0.
							this.pRetornoObtenerCaracteristicasFirmware.usCapacidadRestanteMf = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerCaracteristicasFirmware.usCapacidadRestanteMf = 0U;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 10U);
					if (length > 0U)
					{
						this.pRetornoObtenerCaracteristicasFirmware.sCapacidadRestanteMa = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerDatosSerializacion()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[257];
			try
			{
				VmaxComClass.NewMessage();
				// The request is a single double-quote character.
				string szField = "\"";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Unlike the firmware query, lengths are not checked here, so an empty field
					// stores an empty string instead of keeping the old value.
					this.pRetornoObtenerDatosSerializacion.sSerialFiscal = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 2U);
					this.pRetornoObtenerDatosSerializacion.sSerialPrinter = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 3U);
					this.pRetornoObtenerDatosSerializacion.sSerialKit = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 4U);
					// Field 4 is stored as sSerialMa and field 5 as sSerialMf.
					this.pRetornoObtenerDatosSerializacion.sSerialMa = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 5U);
					this.pRetornoObtenerDatosSerializacion.sSerialMf = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ConfigurarFechaHora(string sFecha, string sHora)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "C";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// sFecha and sHora go out as fixed 8- and 4-character fields, the same widths
				// ObtenerFechaHora cuts its reply into. Nothing here validates or pads them, so
				// the caller must format them.
				VmaxComClass.AddMessageField(ref sFecha, 8U);
				VmaxComClass.AddMessageField(ref sHora, 4U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				// No reply field is read; the status alone tells whether the device accepted the
				// values.
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerFechaHora()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[17];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "f";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// A reply of 8 characters or fewer leaves both members unchanged. For a
					// 12-character reply, characters 1 to 8 become sFecha and 9 to 12 become
					// sHora. With 9 to 11 characters the two slices overlap.
					if (length > 8U)
					{
						this.pRetornoObtenerFechaHora.sFecha = Strings.Left(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])), 8);
						this.pRetornoObtenerFechaHora.sHora = Strings.Right(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])), 4);
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerAnchoCarro()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[17];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "J";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// TryParse writes straight into the struct member and stores 0 when the text
					// is not an unsigned integer, without affecting the returned status.
					uint.TryParse(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])), out this.pRetornoObtenerAnchoCarro.uiCW);
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ConfigurarDatosFiscalizacion(string sRazonSocialContribuyente, string sDireccionFiscalContribuyente, string sRifContribuyente, ushort usTasa1, ushort usTasa2, ushort usTasa3, uint uiKey = 0U)
		{
			// Sends nothing and ignores every argument; callers always receive INVALID_FUNCTION,
			// 65534.
			uint result = INVALID_FUNCTION;
			return result;
		}

		public uint ConfigurarRif(string sRifContribuyente, uint uiKey = 0U)
		{
			// Sends nothing and ignores both arguments; the result is always INVALID_FUNCTION.
			uint result = INVALID_FUNCTION;
			return result;
		}

		public uint ObtenerDatosFiscalizacion()
		{
			uint length = 0U;
			uint result;
			// A 513-byte buffer, of which the clears below zero only the first 256 bytes between
			// fields.
			byte[] buffer = new byte[513];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "&";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Empty fields leave the previous value. The three rates are parsed as 16-bit
					// values and become 0 when they cannot be parsed.
					if (length > 0U)
					{
						this.pRetornoObtenerDatosFiscalizacion.sRazonSocialContribuyente = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 2U);
					if (length > 0U)
					{
						this.pRetornoObtenerDatosFiscalizacion.sDireccionFiscalContribuyente = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 3U);
					if (length > 0U)
					{
						this.pRetornoObtenerDatosFiscalizacion.sRifContribuyente = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 4U);
					if (length > 0U)
					{
						try
						{
							this.pRetornoObtenerDatosFiscalizacion.usTasa1 = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerDatosFiscalizacion.usTasa1 = 0;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 5U);
					if (length > 0U)
					{
						try
						{
							this.pRetornoObtenerDatosFiscalizacion.usTasa2 = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerDatosFiscalizacion.usTasa2 = 0;
							ProjectData.ClearProjectError();
						}
					}
					Array.Clear(buffer, 0, 256);
					VmaxComClass.GetResponseField(buffer, ref length, 6U);
					if (length > 0U)
					{
						try
						{
							this.pRetornoObtenerDatosFiscalizacion.usTasa3 = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
						}
						catch (Exception parseError)
						{
							ProjectData.SetProjectError(parseError);
							this.pRetornoObtenerDatosFiscalizacion.usTasa3 = 0;
							ProjectData.ClearProjectError();
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ConfigurarLineasEncabezado(ushort usNumLinea, string sTexto)
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[17];
			// The output buffer gets the input's length. Strings.Len returns 0 for null, so a null
			// sTexto gives an empty buffer.
			string sOutString = Strings.Space(Strings.Len(sTexto));
			// Runs before the try, so an exception from this native call reaches the caller
			// instead of becoming a status code.
			VmaxComClass.CharSubstitution(ref sTexto, ref sOutString);
			try
			{
				int lineWidth = 0;
				VmaxComClass.NewMessage();
				// First exchange: the same '!' query ObtenerCaracteristicasFirmware sends, used
				// here only to learn the line width.
				string szField = "!";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					// Field 6 of that reply, which ObtenerCaracteristicasFirmware stores as
					// usIdMecanismo, is taken as the width used to blank a line.
					VmaxComClass.GetResponseField(buffer, ref length, 6U);
					if (length > 0U)
					{
						lineWidth = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
					}
					else
					{
						result = UNKNOWN_ERROR;
					}
				}
				else
				{
					result = UNKNOWN_ERROR;
				}
				// Second exchange: 'F', the line number, then '1' for a header line
				// (ConfigurarLineasCola sends '0' here), then the text.
				VmaxComClass.NewMessage();
				szField = "F";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// The line number is sent with a field width of 1.
				szField = usNumLinea.ToString();
				VmaxComClass.AddMessageField(ref szField, 1U);
				szField = "1";
				VmaxComClass.AddMessageField(ref szField, 1U);
				if (string.IsNullOrEmpty(sTexto))
				{
					// Empty or null text blanks the line. With width 40 the field is ';;;' plus 37
					// spaces, 40 characters in all. If the width query failed, the width is still
					// 0, Space(-3) throws, and the catch returns 1.
					szField = ";;;" + Strings.Space(checked(lineWidth - 3));
					VmaxComClass.AddMessageField(ref szField, checked((uint)lineWidth));
				}
				else
				{
					// Non-empty text sends the substituted copy, not sTexto itself.
					VmaxComClass.AddMessageField(ref sOutString, checked((uint)sOutString.Length));
				}
				// The longer 5000 ms timeout applies only to the write.
				result = VmaxComClass.SendSerialMessage(5000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				// Exceptions in this method return 1 rather than UNKNOWN_ERROR.
				result = 1U;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerLineasEncabezado(ushort usNumLinea)
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[129];
			try
			{
				VmaxComClass.NewMessage();
				// The request is '(', the line number at its own digit count, then '1' to select
				// header lines; ObtenerLineasCola sends '0' in that last position.
				string text = "(";
				VmaxComClass.AddMessageField(ref text, 1U);
				text = usNumLinea.ToString();
				VmaxComClass.AddMessageField(ref text, checked((uint)Strings.Len(usNumLinea.ToString())));
				text = "1";
				VmaxComClass.AddMessageField(ref text, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Only field 1 is read, into the header field, so trailer results are left
					// intact.
					this.pRetornoObtenerLineasEncabezado.sLinea = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ConfigurarLineasCola(ushort usNumLinea, string sTexto)
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[17];
			string sOutString = Strings.Space(Strings.Len(sTexto));
			VmaxComClass.CharSubstitution(ref sTexto, ref sOutString);
			try
			{
				int lineWidth = 0;
				VmaxComClass.NewMessage();
				string szField = "!";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 6U);
					if (length > 0U)
					{
						lineWidth = Convert.ToUInt16(Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1])));
					}
					else
					{
						result = UNKNOWN_ERROR;
					}
				}
				else
				{
					result = UNKNOWN_ERROR;
				}
				VmaxComClass.NewMessage();
				szField = "F";
				VmaxComClass.AddMessageField(ref szField, 1U);
				szField = usNumLinea.ToString();
				VmaxComClass.AddMessageField(ref szField, 1U);
				// '0' marks a trailer line. Apart from that, this method repeats
				// ConfigurarLineasEncabezado step for step, including the width query and the
				// blank-line rule.
				szField = "0";
				VmaxComClass.AddMessageField(ref szField, 1U);
				if (string.IsNullOrEmpty(sTexto))
				{
					szField = ";;;" + Strings.Space(checked(lineWidth - 3));
					VmaxComClass.AddMessageField(ref szField, checked((uint)lineWidth));
				}
				else
				{
					VmaxComClass.AddMessageField(ref sOutString, checked((uint)sOutString.Length));
				}
				result = VmaxComClass.SendSerialMessage(5000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				// Returns 1 on exceptions, as the header setter does.
				result = 1U;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerLineasCola(ushort usNumLinea)
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[129];
			try
			{
				VmaxComClass.NewMessage();
				string text = "(";
				VmaxComClass.AddMessageField(ref text, 1U);
				text = usNumLinea.ToString();
				VmaxComClass.AddMessageField(ref text, checked((uint)Strings.Len(usNumLinea.ToString())));
				// '0' selects trailer lines, and the answer is stored in
				// pRetornoObtenerLineasCola.
				text = "0";
				VmaxComClass.AddMessageField(ref text, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					this.pRetornoObtenerLineasCola.sLinea = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ConfigurarFuente(byte bFuente, byte bAnchoCarro = 0, byte bTamPapel = 0)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = ":";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// Each byte goes out as decimal text at its own length: font 2 becomes the
				// one-character field '2', and 12 would become the two-character field '12'.
				szField = bFuente.ToString();
				VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Len(bFuente.ToString())));
				szField = bAnchoCarro.ToString();
				VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Len(bAnchoCarro.ToString())));
				szField = bTamPapel.ToString();
				VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Len(bTamPapel.ToString())));
				VmaxComClass.SendSerialMessage(500);
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ObtenerFuente()
		{
			// Sends nothing; the result is always INVALID_FUNCTION.
			uint result = INVALID_FUNCTION;
			return result;
		}

		public uint ObtenerInfoSD()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[129];
			try
			{
				VmaxComClass.NewMessage();
				string szField = "g";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Requires the native length to exceed 33; a shorter reply leaves the struct
					// unchanged.
					if (length > 33U)
					{
						// The offsets below apply to the trimmed text. Substring throws if
						// trimming left fewer than 33 characters, and the catch reports that as
						// UNKNOWN_ERROR.
						string text = Strings.Trim(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
						// Fixed layout: a 10-character serial, a 16-character RIF at offset 10, a
						// 4-digit ID at 26, a 3-digit space value at 30, and the remainder from 33
						// as size text.
						this.pRetornoObtenerInfoSD.sSerial = text.Substring(0, 10);
						this.pRetornoObtenerInfoSD.sRif = text.Substring(10, 16);
						// TryParse stores 0 in uiID or uiEspacio when its slice is not numeric.
						uint.TryParse(text.Substring(26, 4), out this.pRetornoObtenerInfoSD.uiID);
						uint.TryParse(text.Substring(30, 3), out this.pRetornoObtenerInfoSD.uiEspacio);
						this.pRetornoObtenerInfoSD.sTamaño = text.Substring(33).Trim();
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint Reset()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				// A single-character command with no parameters and no reply fields; the status is
				// the whole result, as in AvanzarLinea below.
				string szField = "b";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint AvanzarLinea()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "U";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint AbrirCajonDinero(byte bCajon)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "]";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// bCajon is sent as decimal text with width 1.
				szField = bCajon.ToString();
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(500);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint AbrirCF(string sRazonSocial, string sRif, string sTipo, string sNCD, string SMaquina, string sFecha, string sHora, int iCw = 40)
		{
			uint result;
			byte[] buffer = new byte[20];
			// text and length receive the reply to the opening command.
			string text = "";
			uint length = 0U;
			try
			{
				VmaxComClass.NewMessage();
				// Opening command: 'L', '&' and the first character of sTipo, sent with a 6000 ms
				// timeout.
				string szField = "L";
				VmaxComClass.AddMessageField(ref szField, 1U);
				szField = "&";
				VmaxComClass.AddMessageField(ref szField, 1U);
				szField = Strings.Left(sTipo, 1);
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(6000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Reply field 1 is shaped number*number; for example, 123*45 gives
					// uiNumeroFactura 123 and uiUltNumeroCancelado 45. A missing '*', or a '*' in
					// first position, leaves both unchanged.
					text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					int position = text.IndexOf("*");
					if (position > 0)
					{
						this.pRetornoAbrirFactura.uiNumeroFactura = Convert.ToUInt32(Strings.Left(text, position));
						this.pRetornoAbrirFactura.uiUltNumeroCancelado = Convert.ToUInt32(Strings.Right(text, checked(text.Length - position - 1)));
					}
				}
				// 14 is the length of the 'Razon Social: ' prefix added to the first line. The
				// line count is (14 + name length) / iCw + 1, except that a total of exactly iCw
				// gives 1. With iCw 40, a 26-character name fits on one line and a 30-character
				// name gives 44/40 + 1 = 2 lines.
				int lineCount = checked(14 + sRazonSocial.Length);
				if (lineCount == iCw)
				{
					lineCount = 1;
				}
				else
				{
					lineCount /= iCw;
					lineCount = checked(lineCount + 1);
				}
				for (int i = 1; i <= lineCount; i = checked(i + 1))
				{
					VmaxComClass.NewMessage();
					szField = "V";
					VmaxComClass.AddMessageField(ref szField, 1U);
					if (i == 1)
					{
						// The first line carries the prefix plus iCw - 14 name characters; with
						// iCw 40 that is 26, and those characters are removed from sRazonSocial
						// before the next line.
						szField = "Razon Social: " + Strings.Left(sRazonSocial, checked(iCw - 14));
						VmaxComClass.AddMessageField(ref szField, checked((uint)(Strings.Left(sRazonSocial, iCw - 14).Length + 14)));
						if (sRazonSocial.Length > checked(iCw - 14))
						{
							sRazonSocial = sRazonSocial.Remove(0, checked(iCw - 14));
						}
					}
					else
					{
						// Later lines take up to iCw characters each and remove them only when
						// more remain, so the last chunk is sent as it is.
						szField = Strings.Left(sRazonSocial, iCw);
						VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Left(sRazonSocial, iCw).Length));
						if (sRazonSocial.Length > iCw)
						{
							sRazonSocial = sRazonSocial.Remove(0, iCw);
						}
					}
					result = VmaxComClass.SendSerialMessage(4000);
					if (result != SUCCESS)
					{
						// A send or status failure stops the name lines. Because result is then
						// nonzero, all remaining lines are skipped too.
						break;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
					if (result != SUCCESS)
					{
						break;
					}
				}
				if (result == SUCCESS)
				{
					VmaxComClass.NewMessage();
					szField = "V";
					VmaxComClass.AddMessageField(ref szField, 1U);
					// 'CI/Rif: ' is 8 characters, hence the width sRif.Length + 8.
					szField = "CI/Rif: " + sRif;
					VmaxComClass.AddMessageField(ref szField, checked((uint)(sRif.Length + 8)));
					result = VmaxComClass.SendSerialMessage(4000);
					if (result != SUCCESS)
					{
						return result;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
					if (Conversions.ToDouble(sTipo) == 2.0)
					{
						if (result == SUCCESS)
						{
							VmaxComClass.NewMessage();
							szField = "V";
							VmaxComClass.AddMessageField(ref szField, 1U);
							szField = "Datos del Documento Original:";
							// 29 is the exact length of this caption.
							VmaxComClass.AddMessageField(ref szField, 29U);
							result = VmaxComClass.SendSerialMessage(4000);
							if (result != SUCCESS)
							{
								return result;
							}
							do
							{
								result = VmaxComClass.GetCommunicationState();
							}
							while (result == PORT_IDLE);
							result = VmaxComClass.GetLastCommError();
							if (result == SUCCESS)
							{
								VmaxComClass.NewMessage();
								szField = "V";
								VmaxComClass.AddMessageField(ref szField, 1U);
								// Each caption's width adds its fixed prefix length: 8 for
								// 'Numero: ', 7 for 'Fecha: ' and 15 for 'Serial Fiscal: '.
								szField = "Numero: " + sNCD;
								VmaxComClass.AddMessageField(ref szField, checked((uint)(sNCD.Length + 8)));
								result = VmaxComClass.SendSerialMessage(4000);
								if (result != SUCCESS)
								{
									return result;
								}
								do
								{
									result = VmaxComClass.GetCommunicationState();
								}
								while (result == PORT_IDLE);
								result = VmaxComClass.GetLastCommError();
								if (result == SUCCESS)
								{
									VmaxComClass.NewMessage();
									szField = "V";
									VmaxComClass.AddMessageField(ref szField, 1U);
									szField = "Fecha: " + sFecha;
									VmaxComClass.AddMessageField(ref szField, checked((uint)(sFecha.Length + 7)));
									result = VmaxComClass.SendSerialMessage(4000);
									if (result != SUCCESS)
									{
										return result;
									}
									do
									{
										result = VmaxComClass.GetCommunicationState();
									}
									while (result == PORT_IDLE);
									result = VmaxComClass.GetLastCommError();
									if (result == SUCCESS)
									{
										VmaxComClass.NewMessage();
										szField = "V";
										VmaxComClass.AddMessageField(ref szField, 1U);
										szField = "Serial Fiscal: " + SMaquina;
										VmaxComClass.AddMessageField(ref szField, checked((uint)(SMaquina.Length + 15)));
										result = VmaxComClass.SendSerialMessage(4000);
										if (result != SUCCESS)
										{
											return result;
										}
										do
										{
											result = VmaxComClass.GetCommunicationState();
										}
										while (result == PORT_IDLE);
										result = VmaxComClass.GetLastCommError();
										if (result == SUCCESS)
										{
											VmaxComClass.NewMessage();
											szField = "V";
											VmaxComClass.AddMessageField(ref szField, 1U);
											szField = "----------------------------------------------------------------------";
											// Only the first iCw characters of this dash run are
											// sent, giving a rule as wide as the text column.
											VmaxComClass.AddMessageField(ref szField, checked((uint)iCw));
											result = VmaxComClass.SendSerialMessage(4000);
											if (result != SUCCESS)
											{
												return result;
											}
											do
											{
												result = VmaxComClass.GetCommunicationState();
											}
											while (result == PORT_IDLE);
											result = VmaxComClass.GetLastCommError();
										}
									}
								}
							}
						}
					}
					else
					{
						// Other document types skip the original-document block and print only the
						// rule.
						VmaxComClass.NewMessage();
						szField = "V";
						VmaxComClass.AddMessageField(ref szField, 1U);
						szField = "----------------------------------------------------------------------";
						VmaxComClass.AddMessageField(ref szField, checked((uint)iCw));
						result = VmaxComClass.SendSerialMessage(4000);
						if (result != SUCCESS)
						{
							return result;
						}
						do
						{
							result = VmaxComClass.GetCommunicationState();
						}
						while (result == PORT_IDLE);
						result = VmaxComClass.GetLastCommError();
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint Item(string sDescripcion, string sCantidad, string sPrecio, string sImpuesto, string sTipo, int iCW = 40)
		{
			uint result = 0U;
			string szField = Strings.Space(20);
			string sDetalle = "";
			string sMonto = "";
			double monto = 0.0;
			// An empty price or quantity becomes 0, which makes the line amount 0. Null also
			// compares equal to empty and becomes 0.
			if (Operators.CompareString(sPrecio, "", false) == 0)
			{
				sPrecio = "0";
			}
			if (Operators.CompareString(sCantidad, "", false) == 0)
			{
				sCantidad = "0";
			}
			try
			{
				// Description lines are length / iCW + 1 'V' text lines of up to iCW characters
				// each; a 45-character description with iCW 40 goes out as 40 characters, then 5.
				int lineCount = sDescripcion.Length;
				lineCount /= iCW;
				lineCount = checked(lineCount + 1);
				for (int i = 1; i <= lineCount; i = checked(i + 1))
				{
					VmaxComClass.NewMessage();
					szField = "V";
					VmaxComClass.AddMessageField(ref szField, 1U);
					szField = Strings.Left(sDescripcion, iCW);
					VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Left(sDescripcion, iCW).Length));
					if (sDescripcion.Length > iCW)
					{
						sDescripcion = sDescripcion.Remove(0, iCW);
					}
					result = VmaxComClass.SendSerialMessage(3000);
					if (result != SUCCESS)
					{
						break;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
					if (result != SUCCESS)
					{
						break;
					}
				}
				// The item line itself is sent only when every description line succeeded.
				if (result == SUCCESS)
				{
					// Round-tripping through double drops leading zeros: '001500' becomes '1500'.
					// Parsing uses the current culture.
					sCantidad = Convert.ToString(Convert.ToDouble(sCantidad));
					sPrecio = Convert.ToString(Convert.ToDouble(sPrecio));
					// Quantity is in thousandths and price in hundredths, so the amount comes out
					// in hundredths: quantity 1500 and price 250 give 1.5 x 250 = 375.
					monto = Convert.ToDouble(sCantidad) / 1000.0 * Convert.ToDouble(sPrecio);
					// The tiny addition lets a product computed as 374.99999999999994 truncate to
					// 375 rather than 374. Fix then truncates toward zero.
					monto = Conversion.Fix(monto + 1E-10);
					// Amounts above ten digits use the 'H' command with a 12-digit amount.
					// Otherwise the 'N' command is used with 10 digits, so 375 becomes 0000000375.
					if (monto > 9999999999.0)
					{
						sMonto = Convert.ToString(monto).PadLeft(12, '0');
						// Price is padded to at least 3 digits and quantity to at least 4, so the
						// comma splits below always have digits on both sides: price '5' becomes
						// '005' and prints as 0,05.
						if (sPrecio.Length < 3)
						{
							sPrecio = Strings.Mid("000", 1, checked(3 - sPrecio.Length)) + sPrecio;
						}
						if (Strings.Len(sCantidad) < 4)
						{
							sCantidad = Strings.Mid("0000", 1, checked(4 - sCantidad.Length)) + sCantidad;
						}
						// Builds the detail as quantity with 3 decimals, 'xBs', then price with 2
						// decimals: quantity 1500 and price 250 give '1,500xBs2,50'.
						sDetalle = string.Concat(new string[]
						{
							Strings.Left(sCantidad, checked(Strings.Len(sCantidad) - 3)),
							",",
							Strings.Right(sCantidad, 3),
							"xBs",
							Strings.Left(sPrecio, checked(Strings.Len(sPrecio) - 2)),
							",",
							Strings.Right(sPrecio, 2)
						});
						// The detail field is exactly 20 characters: shorter text is padded with
						// spaces and longer text is cut.
						if (sDetalle.Length <= 20)
						{
							sDetalle = sDetalle.PadRight(20, ' ');
						}
						else
						{
							sDetalle = Strings.Left(sDetalle, 20);
						}
						VmaxComClass.NewMessage();
						szField = "H";
						VmaxComClass.AddMessageField(ref szField, 1U);
						// Only the first character of sTipo and of sImpuesto is sent.
						szField = Strings.Left(sTipo, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
						VmaxComClass.AddMessageField(ref sDetalle, 20U);
						VmaxComClass.AddMessageField(ref sMonto, 12U);
						szField = Strings.Left(sImpuesto, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
					}
					else
					{
						// Same formatting as the branch above, but with a 10-digit amount for the
						// 'N' command.
						sMonto = Convert.ToString(monto).PadLeft(10, '0');
						if (sPrecio.Length < 3)
						{
							sPrecio = Strings.Mid("000", 1, checked(3 - sPrecio.Length)) + sPrecio;
						}
						if (Strings.Len(sCantidad) < 4)
						{
							sCantidad = Strings.Mid("0000", 1, checked(4 - sCantidad.Length)) + sCantidad;
						}
						sDetalle = string.Concat(new string[]
						{
							Strings.Left(sCantidad, checked(Strings.Len(sCantidad) - 3)),
							",",
							Strings.Right(sCantidad, 3),
							"xBs",
							Strings.Left(sPrecio, checked(Strings.Len(sPrecio) - 2)),
							",",
							Strings.Right(sPrecio, 2)
						});
						if (sDetalle.Length <= 20)
						{
							sDetalle = sDetalle.PadRight(20, ' ');
						}
						else
						{
							sDetalle = Strings.Left(sDetalle, 20);
						}
						VmaxComClass.NewMessage();
						szField = "N";
						VmaxComClass.AddMessageField(ref szField, 1U);
						szField = Strings.Left(sTipo, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
						VmaxComClass.AddMessageField(ref sDetalle, 20U);
						VmaxComClass.AddMessageField(ref sMonto, 10U);
						szField = Strings.Left(sImpuesto, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
					}
					// One send covers whichever of the two messages was built.
					result = VmaxComClass.SendSerialMessage(4000);
					if (result != SUCCESS)
					{
						return result;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ItemDesc(string sDescripcion, string sCantidad, string sPrecio, string sImpuesto, string sTipo, int iCW = 40)
		{
			uint result = 0U;
			string szField = Strings.Space(20);
			string sDetalle = "";
			string sMonto = "";
			// Unlike Item, the amount here is a long produced by Math.Round, which rounds halves
			// to even. Quantity 1500 with price 1 gives 1.5, which Item truncates to 1 but this
			// method rounds to 2; 2.5 rounds to 2.
			long monto = 0L;
			if (Operators.CompareString(sPrecio, "", false) == 0)
			{
				sPrecio = "0";
			}
			if (Operators.CompareString(sCantidad, "", false) == 0)
			{
				sCantidad = "0";
			}
			try
			{
				// Description lines are split and sent exactly as in Item.
				int lineCount = sDescripcion.Length;
				lineCount /= iCW;
				lineCount = checked(lineCount + 1);
				for (int i = 1; i <= lineCount; i = checked(i + 1))
				{
					VmaxComClass.NewMessage();
					szField = "V";
					VmaxComClass.AddMessageField(ref szField, 1U);
					szField = Strings.Left(sDescripcion, iCW);
					VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Left(sDescripcion, iCW).Length));
					if (sDescripcion.Length > iCW)
					{
						sDescripcion = sDescripcion.Remove(0, iCW);
					}
					result = VmaxComClass.SendSerialMessage(3000);
					if (result != SUCCESS)
					{
						break;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
					if (result != SUCCESS)
					{
						break;
					}
				}
				if (result == SUCCESS)
				{
					sCantidad = Convert.ToString(Convert.ToDouble(sCantidad));
					sPrecio = Convert.ToString(Convert.ToDouble(sPrecio));
					monto = checked((long)Math.Round(Convert.ToDouble(sCantidad) / 1000.0 * Convert.ToDouble(sPrecio)));
					// Fix applied to a whole number plus 1e-10 returns the same whole number, so
					// the value from Math.Round is what gets sent.
					monto = checked((long)Math.Round(Conversion.Fix((double)monto + 1E-10)));
					// Above ten digits the command is the character with code 96 and a 12-digit
					// amount; otherwise it is '[' with 10 digits.
					if (monto > 9999999999L)
					{
						sMonto = Convert.ToString(monto).PadLeft(12, '0');
						if (sPrecio.Length < 3)
						{
							sPrecio = Strings.Mid("000", 1, checked(3 - sPrecio.Length)) + sPrecio;
						}
						if (Strings.Len(sCantidad) < 4)
						{
							sCantidad = Strings.Mid("0000", 1, checked(4 - sCantidad.Length)) + sCantidad;
						}
						sDetalle = string.Concat(new string[]
						{
							Strings.Left(sCantidad, checked(Strings.Len(sCantidad) - 3)),
							",",
							Strings.Right(sCantidad, 3),
							"xBs",
							Strings.Left(sPrecio, checked(Strings.Len(sPrecio) - 2)),
							",",
							Strings.Right(sPrecio, 2)
						});
						if (sDetalle.Length <= 20)
						{
							sDetalle = sDetalle.PadRight(20, ' ');
						}
						else
						{
							sDetalle = Strings.Left(sDetalle, 20);
						}
						VmaxComClass.NewMessage();
						szField = Conversions.ToString(Strings.Chr(96));
						VmaxComClass.AddMessageField(ref szField, 1U);
						szField = Strings.Left(sTipo, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
						VmaxComClass.AddMessageField(ref sDetalle, 20U);
						VmaxComClass.AddMessageField(ref sMonto, 12U);
						szField = Strings.Left(sImpuesto, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
					}
					else
					{
						sMonto = Convert.ToString(monto).PadLeft(10, '0');
						if (sPrecio.Length < 3)
						{
							sPrecio = Strings.Mid("000", 1, checked(3 - sPrecio.Length)) + sPrecio;
						}
						if (Strings.Len(sCantidad) < 4)
						{
							sCantidad = Strings.Mid("0000", 1, checked(4 - sCantidad.Length)) + sCantidad;
						}
						sDetalle = string.Concat(new string[]
						{
							Strings.Left(sCantidad, checked(Strings.Len(sCantidad) - 3)),
							",",
							Strings.Right(sCantidad, 3),
							"xBs",
							Strings.Left(sPrecio, checked(Strings.Len(sPrecio) - 2)),
							",",
							Strings.Right(sPrecio, 2)
						});
						if (sDetalle.Length <= 20)
						{
							sDetalle = sDetalle.PadRight(20, ' ');
						}
						else
						{
							sDetalle = Strings.Left(sDetalle, 20);
						}
						VmaxComClass.NewMessage();
						szField = "[";
						VmaxComClass.AddMessageField(ref szField, 1U);
						szField = Strings.Left(sTipo, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
						VmaxComClass.AddMessageField(ref sDetalle, 20U);
						VmaxComClass.AddMessageField(ref sMonto, 10U);
						szField = Strings.Left(sImpuesto, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
					}
					// Uses 3000 ms for the item send, where Item uses 4000.
					result = VmaxComClass.SendSerialMessage(3000);
					if (result != SUCCESS)
					{
						return result;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ItemDev(string sDescripcion, string sCantidad, string sPrecio, string sImpuesto, string sTipo, int iCW = 40)
		{
			uint result = 0U;
			string szField = Strings.Space(20);
			string sDetalle = "";
			string sMonto = "";
			long monto = 0L;
			if (Operators.CompareString(sPrecio, "", false) == 0)
			{
				sPrecio = "0";
			}
			if (Operators.CompareString(sCantidad, "", false) == 0)
			{
				sCantidad = "0";
			}
			try
			{
				int lineCount = sDescripcion.Length;
				lineCount /= iCW;
				lineCount = checked(lineCount + 1);
				for (int i = 1; i <= lineCount; i = checked(i + 1))
				{
					VmaxComClass.NewMessage();
					szField = "V";
					VmaxComClass.AddMessageField(ref szField, 1U);
					szField = Strings.Left(sDescripcion, iCW);
					VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Left(sDescripcion, iCW).Length));
					if (sDescripcion.Length > iCW)
					{
						sDescripcion = sDescripcion.Remove(0, iCW);
					}
					result = VmaxComClass.SendSerialMessage(3000);
					if (result != SUCCESS)
					{
						break;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
					if (result != SUCCESS)
					{
						break;
					}
				}
				if (result == SUCCESS)
				{
					sCantidad = Convert.ToString(Convert.ToDouble(sCantidad));
					sPrecio = Convert.ToString(Convert.ToDouble(sPrecio));
					// Amount rounding follows ItemDesc, not Item.
					monto = checked((long)Math.Round(Convert.ToDouble(sCantidad) / 1000.0 * Convert.ToDouble(sPrecio)));
					monto = checked((long)Math.Round(Conversion.Fix((double)monto + 1E-10)));
					// 'I' with a 12-digit amount above ten digits, otherwise 'R' with 10 digits;
					// the rest of the layout matches Item.
					if (monto > 9999999999L)
					{
						sMonto = Convert.ToString(monto).PadLeft(12, '0');
						if (sPrecio.Length < 3)
						{
							sPrecio = Strings.Mid("000", 1, checked(3 - sPrecio.Length)) + sPrecio;
						}
						if (Strings.Len(sCantidad) < 4)
						{
							sCantidad = Strings.Mid("0000", 1, checked(4 - sCantidad.Length)) + sCantidad;
						}
						sDetalle = string.Concat(new string[]
						{
							Strings.Left(sCantidad, checked(Strings.Len(sCantidad) - 3)),
							",",
							Strings.Right(sCantidad, 3),
							"xBs",
							Strings.Left(sPrecio, checked(Strings.Len(sPrecio) - 2)),
							",",
							Strings.Right(sPrecio, 2)
						});
						if (sDetalle.Length <= 20)
						{
							sDetalle = sDetalle.PadRight(20, ' ');
						}
						else
						{
							sDetalle = Strings.Left(sDetalle, 20);
						}
						VmaxComClass.NewMessage();
						szField = "I";
						VmaxComClass.AddMessageField(ref szField, 1U);
						szField = Strings.Left(sTipo, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
						VmaxComClass.AddMessageField(ref sDetalle, 20U);
						VmaxComClass.AddMessageField(ref sMonto, 12U);
						szField = Strings.Left(sImpuesto, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
					}
					else
					{
						sMonto = Convert.ToString(monto).PadLeft(10, '0');
						if (sPrecio.Length < 3)
						{
							sPrecio = Strings.Mid("000", 1, checked(3 - sPrecio.Length)) + sPrecio;
						}
						if (Strings.Len(sCantidad) < 4)
						{
							sCantidad = Strings.Mid("0000", 1, checked(4 - sCantidad.Length)) + sCantidad;
						}
						sDetalle = string.Concat(new string[]
						{
							Strings.Left(sCantidad, checked(Strings.Len(sCantidad) - 3)),
							",",
							Strings.Right(sCantidad, 3),
							"xBs",
							Strings.Left(sPrecio, checked(Strings.Len(sPrecio) - 2)),
							",",
							Strings.Right(sPrecio, 2)
						});
						if (sDetalle.Length <= 20)
						{
							sDetalle = sDetalle.PadRight(20, ' ');
						}
						else
						{
							sDetalle = Strings.Left(sDetalle, 20);
						}
						VmaxComClass.NewMessage();
						szField = "R";
						VmaxComClass.AddMessageField(ref szField, 1U);
						szField = Strings.Left(sTipo, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
						VmaxComClass.AddMessageField(ref sDetalle, 20U);
						VmaxComClass.AddMessageField(ref sMonto, 10U);
						szField = Strings.Left(sImpuesto, 1);
						VmaxComClass.AddMessageField(ref szField, 1U);
					}
					result = VmaxComClass.SendSerialMessage(3000);
					if (result != SUCCESS)
					{
						return result;
					}
					do
					{
						result = VmaxComClass.GetCommunicationState();
					}
					while (result == PORT_IDLE);
					result = VmaxComClass.GetLastCommError();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint Subtotal()
		{
			uint result;
			byte[] buffer = new byte[20];
			uint length = 0U;
			// Zeroed before sending, so a failed exchange leaves 0 rather than a stale total.
			this.pRetornoSubtotal.llSubtotal = 0.0;
			this.pRetornoSubtotal.uiSubtotal = 0U;
			try
			{
				VmaxComClass.NewMessage();
				// 'O1' goes out as one 2-character field.
				string szField = "O1";
				VmaxComClass.AddMessageField(ref szField, 2U);
				result = VmaxComClass.SendSerialMessage(5000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					// Parsed as double first, and uiSubtotal is filled only when the value fits in
					// uint, so 5000000000 leaves it at 0. A negative or fractional text passes
					// that check but makes ToUInt32 throw, giving UNKNOWN_ERROR with llSubtotal
					// already set.
					this.pRetornoSubtotal.llSubtotal = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					if (this.pRetornoSubtotal.llSubtotal <= 4.294967295E+09)
					{
						this.pRetornoSubtotal.uiSubtotal = Convert.ToUInt32(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint SubtotalT_sinRetorno(string sMontoPago)
		{
			uint result;
			byte[] buffer = new byte[20];
			uint length = 0U;
			this.pRetornoSubtotal.llSubtotal = 0.0;
			this.pRetornoSubtotal.uiSubtotal = 0U;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "OT";
				// 'OT' followed by sMontoPago at a fixed width of 14. Unlike SubtotalT and PagoCF,
				// the amount is not zero-padded here.
				VmaxComClass.AddMessageField(ref szField, 2U);
				VmaxComClass.AddMessageField(ref sMontoPago, 14U);
				result = VmaxComClass.SendSerialMessage(5000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					// Reads the same single total as Subtotal into pRetornoSubtotal, not into the
					// itemized pRetornoSubtotalIT.
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					this.pRetornoSubtotal.llSubtotal = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					if (this.pRetornoSubtotal.llSubtotal <= 4.294967295E+09)
					{
						this.pRetornoSubtotal.uiSubtotal = Convert.ToUInt32(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Sends the byte 196 followed by "T" and the payment amount, then reads the itemized
		/// totals from response fields 1-11.
		/// </summary>
		public uint SubtotalT(string sMontoPago)
		{
			uint result;
			byte[] buffer = new byte[1025];
			uint length = 0U;
			// Every member is zeroed first, so a partial or failed reply never shows values from
			// an earlier call.
			this.pRetornoSubtotalIT.llSubtotal = 0.0;
			this.pRetornoSubtotalIT.llTotAlicuotaA = 0.0;
			this.pRetornoSubtotalIT.llTotAlicuotaG = 0.0;
			this.pRetornoSubtotalIT.llTotAlicuotaR = 0.0;
			this.pRetornoSubtotalIT.llTotIGTF = 0.0;
			this.pRetornoSubtotalIT.llTotVenta_A = 0.0;
			this.pRetornoSubtotalIT.llTotVenta_E = 0.0;
			this.pRetornoSubtotalIT.llTotVenta_G = 0.0;
			this.pRetornoSubtotalIT.llTotVenta_P = 0.0;
			this.pRetornoSubtotalIT.llTotVenta_R = 0.0;
			this.pRetornoSubtotalIT.uiCantidadItems = 0U;
			// Amounts longer than 12 characters are padded to 14, all others to 12: '12345'
			// becomes '000000012345'. The length chosen here also decides the field width passed
			// below.
			if (sMontoPago.Length > 12)
			{
				sMontoPago = sMontoPago.PadLeft(14, '0');
			}
			else
			{
				sMontoPago = sMontoPago.PadLeft(12, '0');
			}
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(196));
				VmaxComClass.AddMessageField(ref szField, 1U);
				szField = "T";
				VmaxComClass.AddMessageField(ref szField, 1U);
				if (sMontoPago.Length == 14)
				{
					VmaxComClass.AddMessageField(ref sMontoPago, 14U);
				}
				else
				{
					VmaxComClass.AddMessageField(ref sMontoPago, 12U);
				}
				result = VmaxComClass.SendSerialMessage(5000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					// Fields are parsed in order. The first unparsable one throws and the method
					// returns UNKNOWN_ERROR, with earlier members filled and later ones still 0.
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					this.pRetornoSubtotalIT.llSubtotal = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					// 1024 of the 1025 bytes are cleared before each read.
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 2U);
					this.pRetornoSubtotalIT.llTotVenta_E = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 3U);
					this.pRetornoSubtotalIT.llTotVenta_G = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 4U);
					this.pRetornoSubtotalIT.llTotAlicuotaG = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 5U);
					this.pRetornoSubtotalIT.llTotVenta_R = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 6U);
					this.pRetornoSubtotalIT.llTotAlicuotaR = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 7U);
					this.pRetornoSubtotalIT.llTotVenta_A = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 8U);
					this.pRetornoSubtotalIT.llTotAlicuotaA = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 9U);
					this.pRetornoSubtotalIT.llTotVenta_P = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 10U);
					this.pRetornoSubtotalIT.uiCantidadItems = Convert.ToUInt32(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
					Array.Clear(buffer, 0, 1024);
					VmaxComClass.GetResponseField(buffer, ref length, 11U);
					this.pRetornoSubtotalIT.llTotIGTF = Convert.ToDouble(Encoding.ASCII.GetString(buffer).Trim(new char[1]));
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint DescuentoCF(string sDescripcion, string sMontoE, string sMontoG, string sMontoR, string sMontoA, string sMontoP = "")
		{
			// The description is forced to exactly 20 characters: 'Promo' gets 15 trailing spaces
			// and a 25-character text loses its last 5. This runs before the try, so a null
			// description throws to the caller.
			if (sDescripcion.Length > 20)
			{
				sDescripcion = Strings.Left(sDescripcion, 20);
			}
			else if (sDescripcion.Length < 20)
			{
				sDescripcion = sDescripcion.PadRight(20);
			}
			// Each amount is left-padded with zeros to 12 characters, so '1500' becomes
			// '000000001500'; longer text is not cut.
			sMontoE = sMontoE.PadLeft(12, '0');
			sMontoG = sMontoG.PadLeft(12, '0');
			sMontoR = sMontoR.PadLeft(12, '0');
			sMontoA = sMontoA.PadLeft(12, '0');
			// sMontoP is optional. When it is empty it is neither padded nor sent, so the message
			// carries four amounts instead of five.
			if (Operators.CompareString(sMontoP, "", false) != 0)
			{
				sMontoP = sMontoP.PadLeft(12, '0');
			}
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				// The command is a single backslash character.
				string szField = "\\";
				VmaxComClass.AddMessageField(ref szField, 1U);
				VmaxComClass.AddMessageField(ref sDescripcion, 20U);
				VmaxComClass.AddMessageField(ref sMontoE, 12U);
				VmaxComClass.AddMessageField(ref sMontoG, 12U);
				VmaxComClass.AddMessageField(ref sMontoR, 12U);
				VmaxComClass.AddMessageField(ref sMontoA, 12U);
				if (Operators.CompareString(sMontoP, "", false) != 0)
				{
					VmaxComClass.AddMessageField(ref sMontoP, 12U);
				}
				result = VmaxComClass.SendSerialMessage(4000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint RecargoCF(string sDescripcion, string sMontoE, string sMontoG, string sMontoR, string sMontoA, string sMontoP = "")
		{
			if (sDescripcion.Length > 20)
			{
				sDescripcion = Strings.Left(sDescripcion, 20);
			}
			else if (sDescripcion.Length < 20)
			{
				sDescripcion = sDescripcion.PadRight(20);
			}
			sMontoE = sMontoE.PadLeft(12, '0');
			sMontoG = sMontoG.PadLeft(12, '0');
			sMontoR = sMontoR.PadLeft(12, '0');
			sMontoA = sMontoA.PadLeft(12, '0');
			if (Operators.CompareString(sMontoP, "", false) != 0)
			{
				sMontoP = sMontoP.PadLeft(12, '0');
			}
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				// Same layout as DescuentoCF, with '~' as the command.
				string szField = "~";
				VmaxComClass.AddMessageField(ref szField, 1U);
				VmaxComClass.AddMessageField(ref sDescripcion, 20U);
				VmaxComClass.AddMessageField(ref sMontoE, 12U);
				VmaxComClass.AddMessageField(ref sMontoG, 12U);
				VmaxComClass.AddMessageField(ref sMontoR, 12U);
				VmaxComClass.AddMessageField(ref sMontoA, 12U);
				if (Operators.CompareString(sMontoP, "", false) != 0)
				{
					VmaxComClass.AddMessageField(ref sMontoP, 12U);
				}
				result = VmaxComClass.SendSerialMessage(4000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public ushort PagoCF(string sMontoPago, string sDescripcionPago, int sTipo)
		{
			// The description is padded or cut to 20 characters, and the amount is zero-padded to
			// 12 digits, or to 14 when it is longer than 12.
			sDescripcionPago = ((sDescripcionPago.Length <= 20) ? sDescripcionPago.PadRight(20) : Strings.Left(sDescripcionPago, 20));
			if (sMontoPago.Length > 12)
			{
				sMontoPago = sMontoPago.PadLeft(14, '0');
			}
			else
			{
				sMontoPago = sMontoPago.PadLeft(12, '0');
			}
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField;
				// A 14-digit amount uses the 'a' command with a 14-character field; otherwise 'P'
				// with 12.
				if (sMontoPago.Length == 14)
				{
					szField = "a";
					VmaxComClass.AddMessageField(ref szField, 1U);
					// Only the first character of sTipo's decimal text is sent: 3 gives '3', 12
					// gives '1', and a negative number gives '-'.
					szField = Strings.Left(Conversions.ToString(sTipo), 1);
					VmaxComClass.AddMessageField(ref szField, 1U);
					VmaxComClass.AddMessageField(ref sDescripcionPago, 20U);
					VmaxComClass.AddMessageField(ref sMontoPago, 14U);
				}
				else
				{
					szField = "P";
					VmaxComClass.AddMessageField(ref szField, 1U);
					szField = Strings.Left(Conversions.ToString(sTipo), 1);
					VmaxComClass.AddMessageField(ref szField, 1U);
					VmaxComClass.AddMessageField(ref sDescripcionPago, 20U);
					VmaxComClass.AddMessageField(ref sMontoPago, 12U);
				}
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					// This checked narrowing to ushort is inside the try, so a code above 65535
					// here becomes UNKNOWN_ERROR.
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			// This final narrowing is outside the try, so a status above 65535 would raise
			// OverflowException to the caller. UNKNOWN_ERROR itself, 65535, fits exactly.
			return checked((ushort)result);
		}

		public uint Cancelar()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "Q";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(6000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint Cerrar()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "M";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// Uses a 45000 ms timeout, the longest of the invoice steps.
				result = VmaxComClass.SendSerialMessage(45000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ReimprimirDocumento(string sTipo, string sNumero)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "h";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// sTipo goes out at width 1, then a fixed '0', then the document number
				// zero-padded to 8, so '57' becomes '00000057'.
				VmaxComClass.AddMessageField(ref sTipo, 1U);
				szField = "0";
				VmaxComClass.AddMessageField(ref szField, 1U);
				szField = sNumero.PadLeft(8, '0');
				VmaxComClass.AddMessageField(ref szField, 8U);
				// 150000 ms, the longest timeout in the class.
				result = VmaxComClass.SendSerialMessage(150000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint AbrirDNF()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "S";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint CerrarDNF()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "T";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(5000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint TextoNoFiscal(string sLinea)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "V";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// Sends 'V' followed by the whole line at its own length; AbrirCF and the item
				// methods print their text lines through the same command. Lines are not split or
				// cut here, so width control is left to the caller.
				VmaxComClass.AddMessageField(ref sLinea, checked((uint)sLinea.Length));
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint TextoNoFiscalEnriquecido(string lineaComen, bool m_bNegrita, bool m_bDobleAlto, bool m_bDobleAncho, bool m_bSubrayado, bool m_bReducido, bool m_bCodigoBarra, ushort nTipoCodigoBarra, string m_strAlto, string m_nAncho, ushort m_nImprime)
		{
			// Builds a format prefix in formato and sends it together with the text as a single
			// field. Unlike most methods there is no try, so parse errors and native exceptions
			// reach the caller.
			byte[] formato = new byte[513];
			// 86 is the character 'V', the command TextoNoFiscal sends, and 27 equals the ESC
			// constant.
			formato[0] = 86;
			formato[1] = 27;
			// Style flags add into byte 2: bold 4, double height 8, double width 16, underline 32,
			// reduced 64. Bold plus underline gives 36.
			if (m_bNegrita)
			{
				formato[2] = 4;
			}
			if (m_bDobleAlto)
			{
				formato[2] = checked((byte)(formato[2] + 8));
			}
			if (m_bDobleAncho)
			{
				formato[2] = checked((byte)(formato[2] + 16));
			}
			if (m_bSubrayado)
			{
				formato[2] = checked((byte)(formato[2] + 32));
			}
			if (m_bReducido)
			{
				formato[2] = checked((byte)(formato[2] + 64));
			}
			if (m_bCodigoBarra)
			{
				// A barcode replaces byte 2 with 128, discarding the style sum. Bytes 3 to 7 then
				// hold the barcode type, the print option as an ASCII digit (1 gives 49, the
				// character '1'), width + 1, height, and 48.
				formato[2] = 128;
				formato[3] = checked((byte)nTipoCodigoBarra);
				formato[4] = checked((byte)(m_nImprime + 48));
				// m_nAncho and m_strAlto must be numeric text. Non-numeric text, or results
				// outside a byte, throw, and with no catch here the exception reaches the caller.
				formato[5] = checked((byte)(Conversions.ToInteger(m_nAncho) + 1));
				formato[6] = checked((byte)Conversions.ToInteger(m_strAlto));
				formato[7] = 48;
			}
			// Type 57 overwrites bytes 3 to 6 with fixed values whether or not m_bCodigoBarra is
			// set. Byte 2 keeps its earlier value, which is 0 when no flag was set.
			if (nTipoCodigoBarra == 57)
			{
				formato[3] = checked((byte)nTipoCodigoBarra);
				formato[4] = 53;
				formato[5] = 48;
				formato[6] = 48;
			}
			VmaxComClass.NewMessage();
			string szField = null;
			// Any style flag takes precedence: only the 3-byte prefix is sent and the barcode
			// bytes are ignored.
			if (m_bNegrita | m_bDobleAlto | m_bDobleAncho | m_bSubrayado | m_bReducido)
			{
				szField = Conversions.ToString(Strings.Chr((int)formato[0])) + Conversions.ToString(Strings.Chr((int)formato[1])) + Conversions.ToString(Strings.Chr((int)formato[2]));
			}
			else
			{
				// Without style flags, a barcode sends the 8-byte prefix, and type 57 then
				// replaces it with the 7-byte one.
				if (m_bCodigoBarra)
				{
					szField = string.Concat(new string[]
					{
						Conversions.ToString(Strings.Chr((int)formato[0])),
						Conversions.ToString(Strings.Chr((int)formato[1])),
						Conversions.ToString(Strings.Chr((int)formato[2])),
						Conversions.ToString(Strings.Chr((int)formato[3])),
						Conversions.ToString(Strings.Chr((int)formato[4])),
						Conversions.ToString(Strings.Chr((int)formato[5])),
						Conversions.ToString(Strings.Chr((int)formato[6])),
						Conversions.ToString(Strings.Chr((int)formato[7]))
					});
				}
				if (nTipoCodigoBarra == 57)
				{
					szField = string.Concat(new string[]
					{
						Conversions.ToString(Strings.Chr((int)formato[0])),
						Conversions.ToString(Strings.Chr((int)formato[1])),
						Conversions.ToString(Strings.Chr((int)formato[2])),
						Conversions.ToString(Strings.Chr((int)formato[3])),
						Conversions.ToString(Strings.Chr((int)formato[4])),
						Conversions.ToString(Strings.Chr((int)formato[5])),
						Conversions.ToString(Strings.Chr((int)formato[6]))
					});
				}
			}
			// When no prefix applies, szField is still null and the concatenation yields
			// lineaComen alone.
			szField += lineaComen;
			// The whole prefixed line goes out as one field at its full length.
			VmaxComClass.AddMessageField(ref szField, checked((uint)Strings.Len(szField)));
			uint result = VmaxComClass.SendSerialMessage(5000);
			if (result != SUCCESS)
			{
				return result;
			}
			do
			{
				result = VmaxComClass.GetCommunicationState();
			}
			while (result == PORT_IDLE);
			result = VmaxComClass.GetLastCommError();
			return result;
		}

		public uint AbrirGavetaDinero(string sOption = "0")
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "V";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// Sends 'V', the same leading field as TextoNoFiscal, followed by one character of
				// sOption, with a 2000 ms timeout.
				VmaxComClass.AddMessageField(ref sOption, 1U);
				result = VmaxComClass.SendSerialMessage(2000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ReporteX()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "X";
				VmaxComClass.AddMessageField(ref szField, 1U);
				// 15000 ms; ReporteZ below allows 18000.
				result = VmaxComClass.SendSerialMessage(15000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ReporteZ()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "Z";
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(18000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ReporteMfNumZ(string sNumZini, string sNumZfin)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				// 'W0' selects a range by report number. Both ends are zero-padded to 8 digits, so
				// '15' is sent as '00000015'.
				string szField = "W0";
				VmaxComClass.AddMessageField(ref szField, 2U);
				szField = sNumZini.PadLeft(8, '0');
				VmaxComClass.AddMessageField(ref szField, 8U);
				szField = sNumZfin.PadLeft(8, '0');
				VmaxComClass.AddMessageField(ref szField, 8U);
				// Passes 0 as the timeout, as ReporteMfFecha does; no other call in the class uses
				// 0.
				result = VmaxComClass.SendSerialMessage(0);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public uint ReporteMfFecha(string sFechaZini, string sFechaZfin)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = "W1";
				VmaxComClass.AddMessageField(ref szField, 2U);
				// 'W1' selects a range by date. '/' and '-' are stripped, so '12/34/5678' is sent
				// as '12345678'; the result is sent at width 8 without checking its length.
				szField = sFechaZini.Replace("/", "").Replace("-", "");
				VmaxComClass.AddMessageField(ref szField, 8U);
				szField = sFechaZfin.Replace("/", "").Replace("-", "");
				VmaxComClass.AddMessageField(ref szField, 8U);
				result = VmaxComClass.SendSerialMessage(0);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public ushort ObtenerReporteMf(string sNumZ)
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[1025];
			string text = "";
			try
			{
				VmaxComClass.NewMessage();
				string szField;
				// An empty sNumZ sends 'Y1' alone; otherwise 'Y4' followed by the number
				// zero-padded to 4, so '7' becomes '0007'.
				if (sNumZ.Length == 0)
				{
					szField = "Y1";
					VmaxComClass.AddMessageField(ref szField, 2U);
				}
				else
				{
					szField = "Y4";
					VmaxComClass.AddMessageField(ref szField, 2U);
					szField = sNumZ.PadLeft(4, '0');
					VmaxComClass.AddMessageField(ref szField, 4U);
				}
				result = VmaxComClass.SendSerialMessage(2000);
				if (result != SUCCESS)
				{
					// The status is narrowed to ushort inside the try, so a value above 65535 ends
					// as UNKNOWN_ERROR.
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					// A blank reply leaves pRetornoMF unchanged.
					if (Strings.Len(Strings.Trim(text)) > 0)
					{
						// Parsing walks the text, each time taking the characters before the next
						// '*' and removing them along with the '*'. For '15*...', IndexOf gives 2,
						// Mid takes '15' and Remove drops 3 characters. A missing '*' gives -1,
						// Mid throws, and the method returns UNKNOWN_ERROR with earlier members
						// already filled.
						int position = text.IndexOf("*");
						this.pRetornoMF.uiUltNumZ = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						// Date-time values are fixed 12-character runs with no '*' after them, so
						// they are cut by length.
						this.pRetornoMF.sFechaHoraUltNumZ = Strings.Mid(text, 1, 12);
						text = text.Remove(0, 12);
						position = text.IndexOf("*");
						// Twelve counters follow: sales, returns and discounts, each for E, G, R
						// and A.
						this.pRetornoMF.uiTotVenta_E = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotVenta_G = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotVenta_R = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotVenta_A = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDev_E = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDev_G = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDev_R = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDev_A = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDes_E = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDes_G = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDes_R = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotDes_A = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						// The three rates are parsed as uint and stored in int members; the
						// checked conversion throws above int.MaxValue.
						this.pRetornoMF.uiAlicuota_G = checked((int)Convert.ToUInt32(Strings.Mid(text, 1, position)));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiAlicuota_R = checked((int)Convert.ToUInt32(Strings.Mid(text, 1, position)));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiAlicuota_A = checked((int)Convert.ToUInt32(Strings.Mid(text, 1, position)));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotalFacturasEmitidas = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						this.pRetornoMF.sFechaHoraUltFactura = Strings.Mid(text, 1, 12);
						text = text.Remove(0, 12);
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotalFacturasDiarias = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMF.uiTotalNCDiarias = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						// Fixed-width tail: 1 digit of decimals, a 3-character currency, a
						// 10-character serial and a 12-character current date-time.
						this.pRetornoMF.uiNumDecimales = Convert.ToUInt32(Strings.Mid(text, 1, 1));
						text = text.Remove(0, 1);
						this.pRetornoMF.sAbreviacionMoneda = Strings.Mid(text, 1, 3);
						text = text.Remove(0, 3);
						this.pRetornoMF.sSerial = Strings.Mid(text, 1, 10);
						text = text.Remove(0, 10);
						this.pRetornoMF.sFechaHoraActual = Strings.Mid(text, 1, 12);
						text = text.Remove(0, 12);
						// Any remaining text is the optional extended block. A reply that ends
						// after the current date-time leaves those members untouched.
						if (Operators.CompareString(text, "", false) != 0)
						{
							position = text.IndexOf("*");
							this.pRetornoMF.uiTotPercibidoFc = Convert.ToUInt32(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							position = text.IndexOf("*");
							this.pRetornoMF.uiTotPercibidoNc = Convert.ToUInt32(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							position = text.IndexOf("*");
							this.pRetornoMF.uiPagoDivisas = Convert.ToUInt32(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							// This '*'-terminated value is skipped without being stored.
							position = text.IndexOf("*");
							text = text.Remove(0, checked(position + 1));
							position = text.IndexOf("*");
							this.pRetornoMF.llTasaIGTF = Convert.ToDouble(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							position = text.IndexOf("*");
							this.pRetornoMF.llBaseIGTFFactura = Convert.ToDouble(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							position = text.IndexOf("*");
							this.pRetornoMF.llImpuestoIGTFFactura = Convert.ToDouble(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							position = text.IndexOf("*");
							this.pRetornoMF.llBaseIGTFNC = Convert.ToDouble(Strings.Mid(text, 1, position));
							text = text.Remove(0, checked(position + 1));
							// The last value has no trailing '*' and takes the whole remaining
							// text.
							this.pRetornoMF.llImpuestoIGTFNC = Convert.ToDouble(text);
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort ObtenerReporteMf2(string sNumZ)
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[2049];
			try
			{
				VmaxComClass.NewMessage();
				string szField;
				// An empty sNumZ sends 'Y6' alone; otherwise 'Y8' followed by the number
				// zero-padded to 4 digits.
				if (sNumZ.Length == 0)
				{
					szField = "Y6";
					VmaxComClass.AddMessageField(ref szField, 2U);
				}
				else
				{
					szField = "Y8";
					VmaxComClass.AddMessageField(ref szField, 2U);
					szField = sNumZ.PadLeft(4, '0');
					VmaxComClass.AddMessageField(ref szField, 4U);
				}
				result = VmaxComClass.SendSerialMessage(2000);
				if (result != SUCCESS)
				{
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					this.pRetornoMF2.sData = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					if (Strings.Len(Strings.Trim(this.pRetornoMF2.sData)) > 0)
					{
						// Split yields one entry per '*'-separated value, and the code reads
						// entries 0 to 52, so it needs at least 53. A shorter reply throws
						// IndexOutOfRangeException partway through and returns UNKNOWN_ERROR with
						// earlier members set.
						string[] campos = this.pRetornoMF2.sData.Split(new char[]
						{
							'*'
						});
						// Parsed with ToUInt16, so a report number above 65535 throws even though
						// the member is uint.
						this.pRetornoMF2.uiUltNumZ = Convert.ToUInt16(campos[0]);
						this.pRetornoMF2.sFechaHoraUltNumZ = campos[1];
						// Money values arrive as integers in hundredths: '123456' becomes 1234.56.
						this.pRetornoMF2.llBiVenta_E = Convert.ToDouble(campos[2]) / 100.0;
						this.pRetornoMF2.llBiVenta_G = Convert.ToDouble(campos[3]) / 100.0;
						this.pRetornoMF2.llBiVenta_R = Convert.ToDouble(campos[4]) / 100.0;
						this.pRetornoMF2.llBiVenta_A = Convert.ToDouble(campos[5]) / 100.0;
						this.pRetornoMF2.llIvaVenta_G = Convert.ToDouble(campos[6]) / 100.0;
						this.pRetornoMF2.llIvaVenta_R = Convert.ToDouble(campos[7]) / 100.0;
						this.pRetornoMF2.llIvaVenta_A = Convert.ToDouble(campos[8]) / 100.0;
						this.pRetornoMF2.llBiDev_E = Convert.ToDouble(campos[9]) / 100.0;
						this.pRetornoMF2.llBiDev_G = Convert.ToDouble(campos[10]) / 100.0;
						this.pRetornoMF2.llBiDev_R = Convert.ToDouble(campos[11]) / 100.0;
						this.pRetornoMF2.llBiDev_A = Convert.ToDouble(campos[12]) / 100.0;
						this.pRetornoMF2.llIvaDev_G = Convert.ToDouble(campos[13]) / 100.0;
						this.pRetornoMF2.llIvaDev_R = Convert.ToDouble(campos[14]) / 100.0;
						this.pRetornoMF2.llIvaDev_A = Convert.ToDouble(campos[15]) / 100.0;
						this.pRetornoMF2.llBiDes_E = Convert.ToDouble(campos[16]) / 100.0;
						this.pRetornoMF2.llBiDes_G = Convert.ToDouble(campos[17]) / 100.0;
						this.pRetornoMF2.llBiDes_R = Convert.ToDouble(campos[18]) / 100.0;
						this.pRetornoMF2.llBiDes_A = Convert.ToDouble(campos[19]) / 100.0;
						this.pRetornoMF2.llIvaDes_G = Convert.ToDouble(campos[20]) / 100.0;
						this.pRetornoMF2.llIvaDes_R = Convert.ToDouble(campos[21]) / 100.0;
						this.pRetornoMF2.llIvaDes_A = Convert.ToDouble(campos[22]) / 100.0;
						this.pRetornoMF2.llAlicuota_G = Convert.ToDouble(campos[23]) / 100.0;
						this.pRetornoMF2.llAlicuota_R = Convert.ToDouble(campos[24]) / 100.0;
						this.pRetornoMF2.llAlicuota_A = Convert.ToDouble(campos[25]) / 100.0;
						this.pRetornoMF2.uiTotalFacturasEmitidas = Convert.ToUInt32(campos[26]);
						this.pRetornoMF2.sFechaHoraUltFactura = campos[27];
						this.pRetornoMF2.uiTotalFacturasDiarias = Convert.ToUInt32(campos[28]);
						// Entry 29 goes to uiTotalNfDiarias and entry 30 to uiUltimoNf, the
						// reverse of their declaration order.
						this.pRetornoMF2.uiTotalNfDiarias = Convert.ToUInt32(campos[29]);
						this.pRetornoMF2.uiUltimoNf = Convert.ToUInt32(campos[30]);
						this.pRetornoMF2.sFechaHoraUltNf = campos[31];
						this.pRetornoMF2.uiTotalFacturasAnulDiarias = Convert.ToUInt32(campos[32]);
						this.pRetornoMF2.uiUltimaFacturaAnulada = Convert.ToUInt32(campos[33]);
						this.pRetornoMF2.uiTotalNcDiarias = Convert.ToUInt32(campos[34]);
						this.pRetornoMF2.uiTotalNcEmitidas = Convert.ToUInt32(campos[35]);
						this.pRetornoMF2.sFechaHoraUltNc = campos[36];
						this.pRetornoMF2.uiTotalNcAnulDiarias = Convert.ToUInt32(campos[37]);
						this.pRetornoMF2.uiUltimaNcAnulada = Convert.ToUInt32(campos[38]);
						this.pRetornoMF2.uiTotalRmf = Convert.ToUInt32(campos[39]);
						this.pRetornoMF2.uiUltimoRmf = Convert.ToUInt32(campos[40]);
						this.pRetornoMF2.sFechaHoraUltRmf = campos[41];
						// These two members are not read from the reply, so entry 42 follows entry
						// 41 directly.
						this.pRetornoMF2.uiNumDecimales = 2U;
						this.pRetornoMF2.sAbreviacionMoneda = "Bs.";
						this.pRetornoMF2.sSerial = campos[42];
						this.pRetornoMF2.sFechaHoraActual = campos[43];
						this.pRetornoMF2.llTotPercibidoFc = Convert.ToDouble(campos[44]) / 100.0;
						this.pRetornoMF2.llTotPercibidoNc = Convert.ToDouble(campos[45]) / 100.0;
						this.pRetornoMF2.llPagoDivisas = Convert.ToDouble(campos[46]) / 100.0;
						this.pRetornoMF2.sEstadoEnvio = campos[47];
						this.pRetornoMF2.llTasaIGTF = Convert.ToDouble(campos[48]) / 100.0;
						this.pRetornoMF2.llBaseIGTFFactura = Convert.ToDouble(campos[49]) / 100.0;
						this.pRetornoMF2.llImpuestoIGTFFactura = Convert.ToDouble(campos[50]) / 100.0;
						this.pRetornoMF2.llBaseIGTFNC = Convert.ToDouble(campos[51]) / 100.0;
						this.pRetornoMF2.llImpuestoIGTFNC = Convert.ToDouble(campos[52]) / 100.0;
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public uint ObtenerReporteInformativo()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[513];
			string text = "";
			try
			{
				VmaxComClass.NewMessage();
				string szField = "Y0";
				VmaxComClass.AddMessageField(ref szField, 2U);
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					return result;
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					if (Strings.Len(Strings.Trim(text)) > 0)
					{
						// Fixed layout: a 10-character descriptor and a 15-character RIF, both
						// space-trimmed, then three '*'-terminated rates.
						this.pRetornoMI.sDescriptorOrganismoHacienda = Strings.Trim(Strings.Mid(text, 1, 10));
						text = text.Remove(0, 10);
						this.pRetornoMI.sRif = Strings.Trim(Strings.Mid(text, 1, 15));
						text = text.Remove(0, 15);
						int position = text.IndexOf("*");
						this.pRetornoMI.sTasa_1 = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMI.sTasa_2 = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoMI.sTasa_3 = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						// Then 1 digit of decimals, a 10-character currency name, a 3-character
						// abbreviation, a 1-character method, a 10-character serial, an
						// 8-character date and a 4-character time, each removed from the text once
						// read.
						this.pRetornoMI.sNumDecimales = Convert.ToUInt32(Strings.Mid(text, 1, 1));
						text = text.Remove(0, 1);
						this.pRetornoMI.sDescMoneda = Strings.Trim(Strings.Mid(text, 1, 10));
						text = text.Remove(0, 10);
						this.pRetornoMI.sAbreviacionMoneda = Strings.Trim(Strings.Mid(text, 1, 3));
						text = text.Remove(0, 3);
						this.pRetornoMI.sMetodoImpuesto = Strings.Mid(text, 1, 1);
						text = text.Remove(0, 1);
						this.pRetornoMI.sSerial = Strings.Mid(text, 1, 10);
						text = text.Remove(0, 10);
						this.pRetornoMI.sFecha = Strings.Mid(text, 1, 8);
						text = text.Remove(0, 8);
						this.pRetornoMI.sHora = Strings.Mid(text, 1, 4);
						text = text.Remove(0, 4);
						// Any remainder begins with one character that is dropped. The rest must
						// be an unsigned integer, which is stored back as text, so '0300' becomes
						// '300'; non-numeric text ends as UNKNOWN_ERROR.
						if (Operators.CompareString(text, "", false) != 0)
						{
							text = text.Remove(0, 1);
							this.pRetornoMI.sTasaIGTF = Conversions.ToString(Convert.ToUInt32(text));
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public ushort ObtenerContadores()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[513];
			string text = "";
			try
			{
				VmaxComClass.NewMessage();
				string szField = "Y3";
				VmaxComClass.AddMessageField(ref szField, 2U);
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					if (Strings.Len(Strings.Trim(text)) > 0)
					{
						// Three '*'-terminated counters; the fourth takes everything left once
						// trailing spaces are removed.
						int position = text.IndexOf("*");
						this.pRetornoContadores.uiUltFacturaAbierta = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoContadores.uiUltFacturaAnulada = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						position = text.IndexOf("*");
						this.pRetornoContadores.uiUltNCAbierta = Convert.ToUInt32(Strings.Mid(text, 1, position));
						text = text.Remove(0, checked(position + 1));
						text = Strings.RTrim(text);
						this.pRetornoContadores.uiUltNCAnulada = Convert.ToUInt32(Strings.Mid(text, 1, text.Length));
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort ObtenerInfoVcom()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[513];
			string text = "";
			try
			{
				VmaxComClass.NewMessage();
				// The command is the single character with code 176; the network methods below use
				// other single codes in the same way.
				string szField = Conversions.ToString(Strings.Chr(176));
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					if (Strings.Len(Strings.Trim(text)) > 0)
					{
						// Field 1 is a model code from 1 to 4, mapped to a model string. Any other
						// value leaves sModelo as it was.
						if (Operators.CompareString(text, "1", false) == 0)
						{
							this.pRetornoObtenerInfoVcom.sModelo = "VCOM-IW";
						}
						else if (Operators.CompareString(text, "2", false) == 0)
						{
							this.pRetornoObtenerInfoVcom.sModelo = "ISC-DT/I";
						}
						else if (Operators.CompareString(text, "3", false) == 0)
						{
							this.pRetornoObtenerInfoVcom.sModelo = "VCOM-E";
						}
						else if (Operators.CompareString(text, "4", false) == 0)
						{
							this.pRetornoObtenerInfoVcom.sModelo = "ISC-DT/E";
						}
						// A fresh zeroed buffer replaces clearing before each later field.
						buffer = new byte[513];
						VmaxComClass.GetResponseField(buffer, ref length, 2U);
						text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
						// Each later field is read only when the one before it was non-blank, so a
						// blank version stops sTerminalId and sMacAddr from being updated.
						if (Strings.Len(Strings.Trim(text)) > 0)
						{
							this.pRetornoObtenerInfoVcom.sVersion = text;
							buffer = new byte[513];
							VmaxComClass.GetResponseField(buffer, ref length, 3U);
							text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
							if (Strings.Len(Strings.Trim(text)) > 0)
							{
								this.pRetornoObtenerInfoVcom.sTerminalId = text;
								buffer = new byte[513];
								VmaxComClass.GetResponseField(buffer, ref length, 4U);
								text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
								if (Strings.Len(Strings.Trim(text)) > 0)
								{
									this.pRetornoObtenerInfoVcom.sMacAddr = text;
									buffer = new byte[513];
									VmaxComClass.GetResponseField(buffer, ref length, 5U);
									text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
									if (Strings.Len(Strings.Trim(text)) > 0)
									{
										// Field 5 extends the version: version '2' with field 5
										// '7' gives '2.7'.
										this.pRetornoObtenerInfoVcom.sVersion = this.pRetornoObtenerInfoVcom.sVersion + "." + text;
									}
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort ObtenerInfoRed()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[513];
			string text = "";
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(177));
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				if (result == SUCCESS)
				{
					VmaxComClass.GetResponseField(buffer, ref length, 1U);
					text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
					if (Strings.Len(Strings.Trim(text)) > 0)
					{
						// IP, SSID and signal are each read only when the field before was
						// non-blank.
						this.pRetornoObtenerInfoRed.sIpAddress = text;
						buffer = new byte[513];
						VmaxComClass.GetResponseField(buffer, ref length, 2U);
						text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
						if (Strings.Len(Strings.Trim(text)) > 0)
						{
							this.pRetornoObtenerInfoRed.sSsid = text;
							buffer = new byte[513];
							VmaxComClass.GetResponseField(buffer, ref length, 3U);
							text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
							if (Strings.Len(Strings.Trim(text)) > 0)
							{
								// Field 3 is a signed 16-bit number mapped to one of five labels
								// by the bands above 95, 55 to 95, 49 to 54, 30 to 48, and 29 or
								// below; for example, 50 gives 'Good'. Non-numeric text throws and
								// returns UNKNOWN_ERROR.
								int signal = Convert.ToInt16(text);
								if (signal > 95)
								{
									this.pRetornoObtenerInfoRed.sSignalQty = "Excelent";
								}
								else if (signal > 54 & signal <= 95)
								{
									this.pRetornoObtenerInfoRed.sSignalQty = "Very Good";
								}
								else if (signal > 48 & signal <= 54)
								{
									this.pRetornoObtenerInfoRed.sSignalQty = "Good";
								}
								else if (signal > 29 & signal <= 48)
								{
									this.pRetornoObtenerInfoRed.sSignalQty = "Not Good";
								}
								else
								{
									this.pRetornoObtenerInfoRed.sSignalQty = "Bad";
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort ObtenerEstadoConexion()
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(180));
				VmaxComClass.AddMessageField(ref szField, 1U);
				result = VmaxComClass.SendSerialMessage(3000);
				if (result != SUCCESS)
				{
					// A send failure returns early and leaves sEstado unchanged.
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
				// No reply field is read: the state text only mirrors whether the exchange status
				// was 0, and that same status is returned.
				if (result == SUCCESS)
				{
					this.pRetornoObtenerEstadoConexion.sEstado = "CONNECTED";
				}
				else
				{
					this.pRetornoObtenerEstadoConexion.sEstado = "DISCONNECTED";
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort EstablecerRedInalambrica(string sSsid, string sPassw)
		{
			uint result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(181));
				VmaxComClass.AddMessageField(ref szField, 1U);
				// Separators go between the command and each value, whereas the earlier commands
				// only append fields.
				VmaxComClass.AddFieldSeparator();
				VmaxComClass.AddMessageField(ref sSsid, checked((uint)sSsid.Length));
				VmaxComClass.AddFieldSeparator();
				VmaxComClass.AddMessageField(ref sPassw, checked((uint)sPassw.Length));
				// 60000 ms timeout.
				result = VmaxComClass.SendSerialMessage(60000);
				if (result != SUCCESS)
				{
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				result = VmaxComClass.GetLastCommError();
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort ObtenerUrl()
		{
			uint length = 0U;
			ushort result;
			byte[] buffer = new byte[513];
			string text = "";
			// Runs a full ObtenerInfoVcom exchange first, only to refresh sModelo. Its status is
			// discarded, so if it fails the previous model, or null, decides the layout below.
			this.ObtenerInfoVcom();
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(179));
				VmaxComClass.AddMessageField(ref szField, 1U);
				// Here the status is narrowed to ushort as it arrives, inside the try; an
				// out-of-range code ends as 65535.
				result = checked((ushort)VmaxComClass.SendSerialMessage(3000));
				if (result != 0)
				{
					return result;
				}
				do
				{
					result = checked((ushort)VmaxComClass.GetCommunicationState());
				}
				while (result == 2);
				result = checked((ushort)VmaxComClass.GetLastCommError());
				if (result == 0)
				{
					// The models for codes 1 and 2 return the URL as one field; the others return
					// host, path and port as separate fields.
					if (Operators.CompareString(this.RetornoObtenerInfoVcom.sModelo, "VCOM-IW", false) == 0 | Operators.CompareString(this.RetornoObtenerInfoVcom.sModelo, "ISC-DT/I", false) == 0)
					{
						VmaxComClass.GetResponseField(buffer, ref length, 1U);
						text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
						if (Strings.Len(Strings.Trim(text)) > 0)
						{
							this.pRetornoObtenerUrl.sUrl = text;
						}
					}
					else
					{
						string sPuerto = "";
						string sRuta = "";
						string sHost = "";
						VmaxComClass.GetResponseField(buffer, ref length, 1U);
						text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
						if (Strings.Len(Strings.Trim(text)) > 0)
						{
							sHost = text;
							buffer = new byte[513];
							VmaxComClass.GetResponseField(buffer, ref length, 2U);
							text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
							if (Strings.Len(Strings.Trim(text)) > 0)
							{
								sRuta = text;
								buffer = new byte[513];
								VmaxComClass.GetResponseField(buffer, ref length, 3U);
								text = Encoding.ASCII.GetString(buffer).Trim(new char[1]);
								if (Strings.Len(Strings.Trim(text)) > 0)
								{
									sPuerto = text;
									// With host 'h', path '/p' and port '81', the URL is 'h:81/p';
									// an empty port gives 'h/p'. A blank host or path leaves sUrl
									// unchanged.
									this.pRetornoObtenerUrl.sUrl = sHost + ":" + sPuerto + sRuta;
								}
								else
								{
									this.pRetornoObtenerUrl.sUrl = sHost + sRuta;
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = 65535;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public ushort ObtenerListaRedes()
		{
			uint length = 0U;
			uint result;
			byte[] buffer = new byte[4001];
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(191));
				VmaxComClass.AddMessageField(ref szField, 1U);
				// 90000 ms timeout.
				result = VmaxComClass.SendSerialMessage(90000);
				if (result != SUCCESS)
				{
					return checked((ushort)result);
				}
				do
				{
					result = VmaxComClass.GetCommunicationState();
				}
				while (result == PORT_IDLE);
				// The status comes from GetReceivedFrame rather than GetLastCommError; that call
				// also supplies the whole raw frame and its length.
				result = VmaxComClass.GetReceivedFrame(buffer, ref length);
				if (length > 0U)
				{
					// Decoded as UTF-8, unlike the ASCII decoding elsewhere, then stripped of the
					// characters equal to STX, ETX and ACK and of NULs. Any other frame bytes stay
					// in the text.
					this.pRetornoObtenerListaRedes.sListaRedes = Encoding.UTF8.GetString(buffer).Replace("\u0002", "").Replace("\u0003", "").Replace("\u0006", "").Replace("\0", "");
				}
				else
				{
					this.pRetornoObtenerListaRedes.sListaRedes = "";
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = UNKNOWN_ERROR;
				ProjectData.ClearProjectError();
			}
			return checked((ushort)result);
		}

		public ushort EstablecerUrl(string sUrl)
		{
			ushort result;
			// Refreshes sModelo with a full ObtenerInfoVcom exchange, ignoring its status, to
			// choose the layout.
			this.ObtenerInfoVcom();
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(183));
				VmaxComClass.AddMessageField(ref szField, 1U);
				VmaxComClass.AddFieldSeparator();
				if (Operators.CompareString(this.RetornoObtenerInfoVcom.sModelo, "VCOM-IW", false) == 0 | Operators.CompareString(this.RetornoObtenerInfoVcom.sModelo, "ISC-DT/I", false) == 0)
				{
					// For codes 1 and 2 the URL is sent whole after the separator.
					VmaxComClass.AddMessageField(ref sUrl, checked((uint)sUrl.Length));
				}
				else
				{
					string sPuerto = "";
					string sHost = "";
					// For other models, the first 7 characters are dropped without a check, and
					// the host is later rebuilt with a 7-character scheme prefix. The rest is
					// split at ':' and at a backslash: remaining text 'h:81\p' gives host
					// prefix+'h', port '81' and path '\p'. Without ':' the port is empty.
					sUrl = sUrl.Remove(0, 7);
					int position = sUrl.IndexOf(":");
					if (position > 0)
					{
						sHost = "http://" + Strings.Left(sUrl, position);
						sUrl = sUrl.Remove(0, checked(position + 1));
						position = sUrl.IndexOf("\\");
						// A missing backslash gives IndexOf -1, Left throws, and the method
						// returns 65535; input shorter than 7 characters ends the same way.
						sPuerto = Strings.Left(sUrl, position);
						sUrl = sUrl.Remove(0, position);
					}
					else
					{
						position = sUrl.IndexOf("\\");
						sHost = "http://" + Strings.Left(sUrl, position);
						sUrl = sUrl.Remove(0, position);
					}
					// Host, path and port are sent in that order, each after a separator; an empty
					// port still gets its own field.
					VmaxComClass.AddMessageField(ref sHost, checked((uint)sHost.Length));
					VmaxComClass.AddFieldSeparator();
					VmaxComClass.AddMessageField(ref sUrl, checked((uint)sUrl.Length));
					VmaxComClass.AddFieldSeparator();
					VmaxComClass.AddMessageField(ref sPuerto, checked((uint)sPuerto.Length));
				}
				result = checked((ushort)VmaxComClass.SendSerialMessage(3000));
				if (result != 0)
				{
					return result;
				}
				do
				{
					result = checked((ushort)VmaxComClass.GetCommunicationState());
				}
				while (result == 2);
				result = checked((ushort)VmaxComClass.GetLastCommError());
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = 65535;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public ushort EstablecerClave(string sKey)
		{
			ushort result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(184));
				VmaxComClass.AddMessageField(ref szField, 1U);
				VmaxComClass.AddFieldSeparator();
				// The key follows a separator and is sent at its own length.
				VmaxComClass.AddMessageField(ref sKey, checked((uint)sKey.Length));
				// The status is narrowed to ushort at every step, and the catch returns 65535, the
				// same value as UNKNOWN_ERROR.
				result = checked((ushort)VmaxComClass.SendSerialMessage(3000));
				if (result != 0)
				{
					return result;
				}
				do
				{
					result = checked((ushort)VmaxComClass.GetCommunicationState());
				}
				while (result == 2);
				result = checked((ushort)VmaxComClass.GetLastCommError());
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = 65535;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		public ushort ActualizarFw(object sFwName)
		{
			ushort result;
			try
			{
				VmaxComClass.NewMessage();
				string szField = Conversions.ToString(Strings.Chr(190));
				VmaxComClass.AddMessageField(ref szField, 1U);
				VmaxComClass.AddFieldSeparator();
				// The name goes out as text, and its width is read late-bound from the object's
				// Length member. A string sends its full length; an object without Length throws
				// and the method returns 65535.
				szField = Conversions.ToString(sFwName);
				VmaxComClass.AddMessageField(ref szField, Conversions.ToUInteger(NewLateBinding.LateGet(sFwName, null, "Length", new object[0], null, null, null)));
				// 90000 ms timeout, the same as ObtenerListaRedes.
				result = checked((ushort)VmaxComClass.SendSerialMessage(90000));
				if (result != 0)
				{
					return result;
				}
				do
				{
					result = checked((ushort)VmaxComClass.GetCommunicationState());
				}
				while (result == 2);
				result = checked((ushort)VmaxComClass.GetLastCommError());
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = 65535;
				ProjectData.ClearProjectError();
			}
			return result;
		}
	}
}
