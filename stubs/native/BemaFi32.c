/* Stand-in for the Bematech fiscal printer library BemaFi32.dll (not the vendor's library), built as
   libBemaFi32.so for the drivers BemaFI32 and BEMAFI32_2204. It answers as a healthy, idle printer:
   1 is success, 0 a refused command. Every call appends one line to the journal; the counters the
   drivers read back live in the state file (keys "bemafi32.*"):
     bemafi32.documento  open document: 0 none, 1 sale receipt, 2 credit note
     bemafi32.coo        last fiscal document (receipt or credit note), moved when one is closed
     bemafi32.total      the open document's total in hundredths: items sold less items returned, at
                         their rates (global discounts not kept); the close's journal line ends with it
     bemafi32.reducciones, bemafi32.anulados, bemafi32.serie, bemafi32.sensores,
     bemafi32.alicuota1..4 (rates in hundredths: general, reduced, additional, IGTF). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "dispositivo.h"

#define D "BemaFi32"
#define S(x) ((x) ? (x) : "")

static const long alicuotas_def[4] = { 1600, 800, 3100, 300 };

/* Writes text into a VBByRefStr buffer, never past the length the caller gave it; the rest of the
   buffer is cleared with NULs. */
static void escribe(char *buf, const char *texto)
{
    size_t n, l;
    if (!buf)
        return;
    n = strlen(buf);
    l = strlen(texto);
    if (l > n)
        l = n;
    memcpy(buf, texto, l);
    memset(buf + l, '\0', n - l);
}

/* Writes a counter as digits zero-padded to the width of the caller's buffer. */
static void escribe_numero(char *buf, long valor)
{
    char texto[64];
    if (!buf)
        return;
    snprintf(texto, sizeof texto, "%0*ld", (int)(strlen(buf) < 32 ? strlen(buf) : 32), valor);
    escribe(buf, texto);
}

static char nota[48];

static int abre(long tipo)
{
    estado_guardar("bemafi32.documento", tipo);
    estado_guardar("bemafi32.total", 0);
    return 1;
}

/* Closes the open fiscal document: the document counter moves and nota tells its total. */
static int cierra(void)
{
    nota[0] = '\0';
    if (estado_leer("bemafi32.documento", 0) == 0)
        return 0;
    estado_guardar("bemafi32.documento", 0);
    estado_sumar("bemafi32.coo", 1);
    snprintf(nota, sizeof nota, " (total %.2f)", estado_leer("bemafi32.total", 0) / 100.0);
    return 1;
}

static int abierto(void)
{
    return estado_leer("bemafi32.documento", 0) != 0;
}

/* An item needs an open document, a description and a quantity other than zero. */
static int articulo(const char *descripcion, const char *cantidad)
{
    if (!abierto() || !descripcion || !*descripcion || !cantidad || strtod(cantidad, NULL) == 0)
        return 0;
    return 1;
}

/* Adds an item to the open document's total, or with signo -1 takes a returned one off: the
   quantity (three decimals) times the unit price (CasasDecimales decimals) less its percentage
   discount, plus its rate. Discount and rate are hundredths of a percent with any separator
   skipped ("16.00" and "1600" are 16%); "II" is exempt. */
static int suma(int signo, const char *alicuota, const char *cantidad, int decimales, const char *valor, const char *descuento)
{
    double base = strtod(cantidad, NULL) / 1000 * strtod(S(valor), NULL) * (1 - strtod(S(descuento), NULL) / 10000);
    long tasa = 0, centavos;
    for (; decimales > 0; decimales--)
        base /= 10;
    centavos = (long)(base * 100 + 0.5);
    for (alicuota = S(alicuota); *alicuota; alicuota++)
        if (*alicuota >= '0' && *alicuota <= '9')
            tasa = tasa * 10 + *alicuota - '0';
    estado_sumar("bemafi32.total", signo * (centavos + (centavos * tasa + 5000) / 10000));
    return 1;
}

int Bematech_FI_ProgramaAlicuota(const char *Alicuota, int ICMS_ISS)
{
    long n = estado_leer("bemafi32.alicuotas", 0);
    char clave[40];
    diario(D, "Bematech_FI_ProgramaAlicuota(\"%s\", %d)", S(Alicuota), ICMS_ISS);
    if (n >= 4)
        return 0;
    snprintf(clave, sizeof clave, "bemafi32.alicuota%ld", n + 1);
    estado_guardar(clave, strtol(S(Alicuota), NULL, 10));
    estado_guardar("bemafi32.alicuotas", n + 1);
    return 1;
}

int Bematech_FI_ProgramaRedondeo(void) { diario(D, "Bematech_FI_ProgramaRedondeo()"); return 1; }
int Bematech_FI_ProgramaTruncamiento(void) { diario(D, "Bematech_FI_ProgramaTruncamiento()"); return 1; }
int Bematech_FI_ActivaDesactivaReporteZAutomatico(int flag) { diario(D, "Bematech_FI_ActivaDesactivaReporteZAutomatico(%d)", flag); return 1; }
int Bematech_FI_ActivaDesactivaCuponAdicional(int flag) { diario(D, "Bematech_FI_ActivaDesactivaCuponAdicional(%d)", flag); return 1; }
int Bematech_FI_ActivaDesactivaVinculadoComprobanteNoFiscal(int flag) { diario(D, "Bematech_FI_ActivaDesactivaVinculadoComprobanteNoFiscal(%d)", flag); return 1; }
int Bematech_FI_ActivaDesactivaImpresionBitmapMA(int flag) { diario(D, "Bematech_FI_ActivaDesactivaImpresionBitmapMA(%d)", flag); return 1; }
int Bematech_FI_HoraLimiteReporteZ(const char *Hora) { diario(D, "Bematech_FI_HoraLimiteReporteZ(\"%s\")", S(Hora)); return 1; }
int Bematech_FI_ProgramaCliche(const char *Cliche) { diario(D, "Bematech_FI_ProgramaCliche(\"%s\")", S(Cliche)); return 1; }

int Bematech_FI_AbreComprobanteDeVenta(const char *RIF, const char *Nombre)
{
    diario(D, "Bematech_FI_AbreComprobanteDeVenta(\"%s\", \"%s\")", S(RIF), S(Nombre));
    return abre(1);
}

int Bematech_FI_AbreComprobanteDeVentaEx(const char *RIF, const char *Nombre, const char *Direccion)
{
    diario(D, "Bematech_FI_AbreComprobanteDeVentaEx(\"%s\", \"%s\", \"%s\")", S(RIF), S(Nombre), S(Direccion));
    return abre(1);
}

int Bematech_FI_VendeArticulo(const char *Codigo, const char *Descripcion, const char *Alicuota, const char *TipoCantidad,
    const char *Cantidad, int CasasDecimales, const char *ValorUnitario, const char *TipoDescuento, const char *Descuento)
{
    diario(D, "Bematech_FI_VendeArticulo(\"%s\", \"%s\", \"%s\", \"%s\", \"%s\", %d, \"%s\", \"%s\", \"%s\")", S(Codigo), S(Descripcion),
        S(Alicuota), S(TipoCantidad), S(Cantidad), CasasDecimales, S(ValorUnitario), S(TipoDescuento), S(Descuento));
    return articulo(Descripcion, Cantidad) && suma(1, Alicuota, Cantidad, CasasDecimales, ValorUnitario, Descuento);
}

int Bematech_FI_AnulaArticuloAnterior(void) { diario(D, "Bematech_FI_AnulaArticuloAnterior()"); return abierto(); }

/* Cancels the open document, if any; the printer accepts it also when nothing is open. */
int Bematech_FI_AnulaCupon(void)
{
    diario(D, "Bematech_FI_AnulaCupon()");
    if (abierto()) {
        estado_guardar("bemafi32.documento", 0);
        estado_sumar("bemafi32.anulados", 1);
    }
    return 1;
}

int Bematech_FI_CierraCupon(const char *FormaPago, const char *IncrementoDescuento, const char *TipoIncrementoDescuento,
    const char *ValorIncrementoDescuento, const char *ValorPago, const char *Mensaje)
{
    int r = cierra();
    diario(D, "Bematech_FI_CierraCupon(\"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\")%s", S(FormaPago), S(IncrementoDescuento),
        S(TipoIncrementoDescuento), S(ValorIncrementoDescuento), S(ValorPago), S(Mensaje), nota);
    return r;
}

int Bematech_FI_IniciaCierreCupon(const char *IncrementoDescuento, const char *TipoIncrementoDescuento, const char *ValorIncrementoDescuento)
{
    diario(D, "Bematech_FI_IniciaCierreCupon(\"%s\", \"%s\", \"%s\")", S(IncrementoDescuento), S(TipoIncrementoDescuento), S(ValorIncrementoDescuento));
    return abierto();
}

int Bematech_FI_IniciaCierreCuponIGTF(const char *biIGTF)
{
    diario(D, "Bematech_FI_IniciaCierreCuponIGTF(\"%s\")", S(biIGTF));
    return abierto();
}

int Bematech_FI_EfectuaFormaPago(const char *FormaPago, const char *ValorFormaPago)
{
    diario(D, "Bematech_FI_EfectuaFormaPago(\"%s\", \"%s\")", S(FormaPago), S(ValorFormaPago));
    return abierto();
}

int Bematech_FI_FinalizarCierreCupon(const char *Mensaje)
{
    int r = cierra();
    diario(D, "Bematech_FI_FinalizarCierreCupon(\"%s\")%s", S(Mensaje), nota);
    return r;
}

int Bematech_FI_DevolucionArticulo(const char *Codigo, const char *Descripcion, const char *Alicuota, const char *TipoCantidad,
    const char *Cantidad, int CasasDecimales, const char *ValorUnit, const char *TipoDescuento, const char *ValorDesc)
{
    diario(D, "Bematech_FI_DevolucionArticulo(\"%s\", \"%s\", \"%s\", \"%s\", \"%s\", %d, \"%s\", \"%s\", \"%s\")", S(Codigo), S(Descripcion),
        S(Alicuota), S(TipoCantidad), S(Cantidad), CasasDecimales, S(ValorUnit), S(TipoDescuento), S(ValorDesc));
    return articulo(Descripcion, Cantidad) && suma(-1, Alicuota, Cantidad, CasasDecimales, ValorUnit, ValorDesc);
}

int Bematech_FI_AbreNotaDeCredito(const char *Nombre, const char *NumeroSerie, const char *RIF, const char *Dia, const char *Mes,
    const char *Ano, const char *Hora, const char *Minuto, const char *Segundo, const char *COO, const char *MsjPromocional)
{
    diario(D, "Bematech_FI_AbreNotaDeCredito(\"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\", \"%s\")", S(Nombre),
        S(NumeroSerie), S(RIF), S(Dia), S(Mes), S(Ano), S(Hora), S(Minuto), S(Segundo), S(COO), S(MsjPromocional));
    return abre(2);
}

int Bematech_FI_LecturaX(void) { diario(D, "Bematech_FI_LecturaX()"); return 1; }
int Bematech_FI_LecturaXSerial(void) { diario(D, "Bematech_FI_LecturaXSerial()"); return 1; }

/* The Z report closes the day: the reduction counter moves. */
int Bematech_FI_ReduccionZ(const char *Fecha, const char *Hora)
{
    diario(D, "Bematech_FI_ReduccionZ(\"%s\", \"%s\")", S(Fecha), S(Hora));
    estado_sumar("bemafi32.reducciones", 1);
    return 1;
}

int Bematech_FI_InformeGerencial(const char *Texto) { diario(D, "Bematech_FI_InformeGerencial(\"%s\")", S(Texto)); return 1; }
int Bematech_FI_CierraInformeGerencial(void) { diario(D, "Bematech_FI_CierraInformeGerencial()"); return 1; }
int Bematech_FI_FlagFiscalesIII(int Flag) { diario(D, "Bematech_FI_FlagFiscalesIII(%d)", Flag); return 1; }

int Bematech_FI_InformeTransacciones(const char *tipo, const char *Fechaini, const char *Fechafim, const char *Opcion)
{
    diario(D, "Bematech_FI_InformeTransacciones(\"%s\", \"%s\", \"%s\", \"%s\")", S(tipo), S(Fechaini), S(Fechafim), S(Opcion));
    return 1;
}

int Bematech_FI_RecebimientoNoFiscal(const char *IndiceTotalizador, const char *Valor, const char *FormaPago)
{
    diario(D, "Bematech_FI_RecebimientoNoFiscal(\"%s\", \"%s\", \"%s\")", S(IndiceTotalizador), S(Valor), S(FormaPago));
    return 1;
}

int Bematech_FI_AbreComprobanteNoFiscalVinculado(const char *FormaPago, const char *Valor, const char *NumeroCupon)
{
    diario(D, "Bematech_FI_AbreComprobanteNoFiscalVinculado(\"%s\", \"%s\", \"%s\")", S(FormaPago), S(Valor), S(NumeroCupon));
    return 1;
}

int Bematech_FI_ImprimeComprobanteNoFiscalVinculado(const char *Texto) { diario(D, "Bematech_FI_ImprimeComprobanteNoFiscalVinculado(\"%s\")", S(Texto)); return 1; }
int Bematech_FI_CierraComprobanteNoFiscalVinculado(void) { diario(D, "Bematech_FI_CierraComprobanteNoFiscalVinculado()"); return 1; }
int Bematech_FI_Sangria(const char *Valor) { diario(D, "Bematech_FI_Sangria(\"%s\")", S(Valor)); return 1; }
int Bematech_FI_Provision(const char *Valor, const char *FormaPago) { diario(D, "Bematech_FI_Provision(\"%s\", \"%s\")", S(Valor), S(FormaPago)); return 1; }
int Bematech_FI_AbreInformeGerencial(const char *NumInforme) { diario(D, "Bematech_FI_AbreInformeGerencial(\"%s\")", S(NumInforme)); return 1; }

/* Totals that this stand-in does not keep read as zero. */
int Bematech_FI_Agregado(char *ValorIncrementos) { diario(D, "Bematech_FI_Agregado()"); escribe_numero(ValorIncrementos, 0); return 1; }
int Bematech_FI_Cancelamientos(char *ValorCancelamientos) { diario(D, "Bematech_FI_Cancelamientos()"); escribe_numero(ValorCancelamientos, 0); return 1; }
int Bematech_FI_Descuentos(char *ValorDescuentos) { diario(D, "Bematech_FI_Descuentos()"); escribe_numero(ValorDescuentos, 0); return 1; }

int Bematech_FI_DatosUltimaReduccion(char *DatosReduccion)
{
    diario(D, "Bematech_FI_DatosUltimaReduccion()");
    escribe_numero(DatosReduccion, estado_leer("bemafi32.reducciones", 0));
    return 1;
}

int Bematech_FI_NumeroCuponesAnulados(char *NumeroCancelamientos)
{
    diario(D, "Bematech_FI_NumeroCuponesAnulados()");
    escribe_numero(NumeroCancelamientos, estado_leer("bemafi32.anulados", 0));
    return 1;
}

/* The programmed rates as "GGGG,RRRR,AAAA,IIII" (hundredths), as BEMAFI32_2204.validarTasas reads them. */
int Bematech_FI_RetornoAlicuotas(char *Alicuotas)
{
    char texto[64], clave[40];
    long v[4];
    int i;
    diario(D, "Bematech_FI_RetornoAlicuotas()");
    for (i = 0; i < 4; i++) {
        snprintf(clave, sizeof clave, "bemafi32.alicuota%d", i + 1);
        v[i] = estado_leer(clave, alicuotas_def[i]);
    }
    snprintf(texto, sizeof texto, "%04ld,%04ld,%04ld,%04ld", v[0], v[1], v[2], v[3]);
    escribe(Alicuotas, texto);
    return 1;
}

int Bematech_FI_ClavePublica(const char *Clave) { diario(D, "Bematech_FI_ClavePublica(\"%s\")", S(Clave)); return 1; }
int Bematech_FI_ContadorSecuencial(const char *Retorno) { diario(D, "Bematech_FI_ContadorSecuencial(\"%s\")", S(Retorno)); return 1; }
int Bematech_FI_VentaBrutaDiaria(const char *Valor) { diario(D, "Bematech_FI_VentaBrutaDiaria(\"%s\")", S(Valor)); return 1; }
int Bematech_FI_BaudrateProgramado(const char *Baudrate) { diario(D, "Bematech_FI_BaudrateProgramado(\"%s\")", S(Baudrate)); return 1; }
int Bematech_FI_FlagActivacionAlineamientoIzquierda(const char *Flag) { diario(D, "Bematech_FI_FlagActivacionAlineamientoIzquierda(\"%s\")", S(Flag)); return 1; }

/* The sensor bits kept in the state (0: nothing to report). */
int Bematech_FI_FlagSensores(int *Flag)
{
    diario(D, "Bematech_FI_FlagSensores()");
    if (Flag)
        *Flag = (int)estado_leer("bemafi32.sensores", 0);
    return 1;
}

int Bematech_FI_ImprimeClavePublica(void) { diario(D, "Bematech_FI_ImprimeClavePublica()"); return 1; }

int Bematech_FI_NumeroComprobanteFiscal(char *NumeroComprobante)
{
    diario(D, "Bematech_FI_NumeroComprobanteFiscal()");
    escribe_numero(NumeroComprobante, estado_leer("bemafi32.coo", 0));
    return 1;
}

static void serie(char *NumeroSerie)
{
    char texto[32];
    snprintf(texto, sizeof texto, "BE%013ld", estado_leer("bemafi32.serie", 50100000001L));
    escribe(NumeroSerie, texto);
}

int Bematech_FI_NumeroSerieMFD(char *NumeroSerie) { diario(D, "Bematech_FI_NumeroSerieMFD()"); serie(NumeroSerie); return 1; }
int Bematech_FI_NumeroSerie(char *NumeroSerie) { diario(D, "Bematech_FI_NumeroSerie()"); serie(NumeroSerie); return 1; }

int Bematech_FI_NumeroReducciones(char *NumeroReducciones)
{
    diario(D, "Bematech_FI_NumeroReducciones()");
    escribe_numero(NumeroReducciones, estado_leer("bemafi32.reducciones", 0));
    return 1;
}

int Bematech_FI_AccionaGaveta(void) { diario(D, "Bematech_FI_AccionaGaveta()"); return 1; }
int Bematech_FI_Autenticacion(void) { diario(D, "Bematech_FI_Autenticacion()"); return 1; }
int Bematech_FI_ProgramaCaracterAutenticacion(const char *Parametros) { diario(D, "Bematech_FI_ProgramaCaracterAutenticacion(\"%s\")", S(Parametros)); return 1; }

/* The drawer is closed (0). */
int Bematech_FI_VerificaEstadoGaveta(int *EstadoGaveta)
{
    diario(D, "Bematech_FI_VerificaEstadoGaveta()");
    if (EstadoGaveta)
        *EstadoGaveta = 0;
    return 1;
}

int Bematech_FI_AbrePuertaSerial(void) { diario(D, "Bematech_FI_AbrePuertaSerial()"); return 1; }
int Bematech_FI_CierraPuertaSerial(void) { diario(D, "Bematech_FI_CierraPuertaSerial()"); return 1; }

/* ACK 6 and both status bytes clear. */
int Bematech_FI_RetornoImpresora(int *ACK, int *ST1, int *ST2)
{
    diario(D, "Bematech_FI_RetornoImpresora()");
    if (ACK)
        *ACK = 6;
    if (ST1)
        *ST1 = 0;
    if (ST2)
        *ST2 = 0;
    return 1;
}

int Bematech_FI_VerificaImpresoraPrendida(void) { diario(D, "Bematech_FI_VerificaImpresoraPrendida()"); return 1; }
