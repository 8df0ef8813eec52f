/*
 * Defines the base type that each printer driver must extend: a caller holds an ImpresoraDom
 * reference, and the concrete subclass turns each call into device work. The calls cover opening
 * invoice and return documents, adding their lines, closing them, printing non-fiscal text,
 * running X and Z reports and reading status. Nearly every member is abstract. The shown code
 * fixes no call order between headers, lines and closings, so any required sequence is set by the
 * subclasses.
 */
namespace Impresora {
  using System;
  using System.Collections.Generic;

  /// <summary>
  /// Because the class is abstract it cannot be created directly, and a subclass must implement
  /// every abstract member before it can be created.
  /// </summary>
  public abstract class ImpresoraDom {
    public abstract string Modelo();
    public abstract string Modelo2();
    public abstract bool ReporteZ();
    public abstract bool ReporteX();
    /// <summary>
    /// All header fields travel as plain strings, so any formatting or length limit is left to the
    /// subclass.
    /// </summary>
    public abstract bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo,
                                           string ncf);
    public abstract bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact,
                                              string serial, string Ndevol, string tipo, string ncf, string ncf_afec);
    /// <summary>
    /// This is a public field rather than a property, and nothing here initializes it, so it stays
    /// null until a subclass or caller assigns a dictionary.
    /// </summary>
    public Dictionary<string, string> NombresImpresoras;
    /// <summary>
    /// Unlike RenglonesDevolucion this also takes montoDescuento, and ComandoAux carries extra
    /// string pairs whose keys are not fixed here.
    /// </summary>
    public abstract bool RenglonesFactura(String tasa, Decimal cantidad, Decimal precio, String descripcion, String codigo, Decimal descuento,
                                          Decimal montoDescuento, Dictionary<string, string> ComandoAux);

    public abstract bool RenglonesDevolucion(String tasa, Decimal cantidad, Decimal precio, String descripcion, String codigo, Decimal descuento,
                                             Dictionary<string, string> ComandoAux);

    public abstract bool CierreFacturaParcial(Decimal descuento, Decimal recargo, Decimal montoDescuento, Decimal montoRecargo);
    public abstract bool CierreFacturaParcial3085(Decimal descuento, Decimal recargo, Decimal montoDescuento, Decimal montoRecargo);
    public abstract bool CierreFacturaParcialInterno(Decimal descuento, Decimal recargo, Decimal montoDescuento, Decimal montoRecargo, string MensajeFooter);
    /// <summary>
    /// This closing call returns Int32 rather than bool, so its result carries more than success or
    /// failure. formPago maps string keys to string values.
    /// </summary>
    public abstract Int32 CierreFacturaFinal(int tipo, String telef, String direc, String vendedor, String turno, String num_fac, String caja,
                                             String sucursal, String cajero, String totalItems, String vuelto, Decimal totalPagado,
                                             Dictionary<String, String> formPago);

    public abstract bool CierreDevolucion(int tipo, String telef, String direc, String vendedor, String turno, String num_fac, String caja, String sucursal,
                                          String cajero, String totalItems, String vuelto);

    public abstract bool DevuelveRenglon(String tasa, Decimal cantidad, Decimal precio, String descripcion, String codigo, Decimal descuento);
    public abstract bool LimpiaBuffer();
    public abstract bool AnularFactura();
    public abstract bool AbreDocumentoNOFiscal();
    public abstract bool RenglonDocumentoNOFiscal(String linea);
    public abstract bool CierreDocumentoNOFiscal(String linea);
    public abstract String UltimoZ();
    public abstract String UltimaFactura();
    public abstract String SerialImpre();
    public abstract String ModoImpre();
    public abstract Boolean ProbarConexion();
    public abstract bool AbrirGaveta();
    /// <summary>
    /// This is the only member with a body here: it returns 120 unless a subclass overrides it.
    /// </summary>
    public virtual Int16 LargoComentReng { get { return 120; } }
    public abstract bool RenglonesComentario(String linea);
    public abstract void imprimeComentarioFinal(String comentario, String vendedor, String turno, String num_fac, String caja, String sucursal,
                                                String supervisor, String items);

    public abstract bool CierreDevolucionParcial(Decimal descuento, Decimal recargo, Decimal montoDescuento, Decimal montoRecargo);
    /// <summary>
    /// It returns an array, so one call can hand back several strings.
    /// </summary>
    public abstract String[] MensajeError();
    public abstract bool ErrorEstatus();
    public abstract Int16 TipoComentarioRenglon();
    public abstract String UltimaNC();
    public abstract bool ReimprimirFactura(string sNumeroFiscal);
    public abstract bool ReimprimirNotaDeCredito(string sNumeroFiscal);
    public abstract bool ManejaComentario();
    public abstract bool ManejaComentarioFinal();
    public abstract bool PermiteRecargoGlobal();
    public abstract bool PermiteDescRenglon();
    public abstract bool PermiteDescGlobal();
    public abstract bool CapacidadDevuelveRparcial();
    public abstract bool ReimprimeFactura();
    public abstract bool ReimprimeNotaDeCredito();
    public abstract bool Permite100x100DescRenglon();
    public abstract int DecimalesCantidad();
  }
}
