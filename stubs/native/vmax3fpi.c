/* Stand-in for vmax3fpi.dll, the native transport of the Vmax fiscal printers that
   009_VmaxComVe/src/VmaxComClass.cs declares (not the vendor's library). It has the 16 entry points
   of those DllImports and plays a healthy, idle printer behind them: a message is built with
   NewMessage/AddMessageField/AddFieldSeparator, SendSerialMessage hands it to the printer, which
   answers at once with the fields that VmaxComClass parses for that command, built from what it was
   sent and from its state. Counters (last invoice, credit note, non-fiscal document, cancelled ones,
   Z reports, fiscal memory reports), the open document, the day's totals, each Z report's record and
   the clock offset live in the state file; the network settings and the header and footer lines
   only in memory. One journal line per command received: the message's fields joined with '|'
   (bytes below 0x20 as <XX>, a refused command ends in " (NAK)"), and the port opening and closing.
   Status codes: 1 when a message is sent with the port closed, 21 (NAK) from GetLastCommError when
   the printer refuses the command (no open document for it, an unknown Z, a zero amount...).
   Under Mono, a VBByRefStr argument arrives as UTF-8 bytes and the caller's string is rebuilt from
   as many bytes as it had characters, so a non-ASCII character would cut a byte sequence there: the
   functions that take such a buffer read it as Latin-1 characters and leave in it the same text with
   '?' for each non-ASCII character, which keeps the rebuilt string whole. */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "dispositivo.h"

#define DISPOSITIVO "vmax3fpi"
#define ERROR_PUERTO 1u
#define ERROR_NAK 21u
#define MAX_PIEZAS 40
#define MAX_PIEZA 512
#define MAX_CAMPOS 16
#define MAX_CAMPO 1024
#define STX 0x02
#define ETX 0x03
#define FS 0x1C

#define SERIAL "VMX1000001"
#define RIF "J000000001"
#define ANCHO 40
#define TASA_IGTF 300

typedef unsigned char byte;

static int puerto_abierto;
static byte piezas[MAX_PIEZAS][MAX_PIEZA + 1];
static int largo_pieza[MAX_PIEZAS], npiezas;
static byte campos[MAX_CAMPOS][MAX_CAMPO];
static int largo_campo[MAX_CAMPOS], ncampos;
static byte enviado[MAX_PIEZAS * (MAX_PIEZA + 1) + 2], recibido[MAX_CAMPOS * (MAX_CAMPO + 1) + 2];
static uint32_t largo_enviado, largo_recibido, ultimo_error;
static char encabezado[2][10][ANCHO + 1], red[65], url[257];

/* Rate slots: 0 exempt, 1 general, 2 reduced, 3 additional, 4 "percibido"; rates in hundredths. */
static const long tasas[5] = { 0, 1600, 800, 3100, 0 };
/* The day's totals, reset by the Z report, and the counters a Z report's record keeps. */
static const char *del_dia[] = { "venta0", "venta1", "venta2", "venta3", "venta4", "dev0", "dev1", "dev2", "dev3",
    "dev4", "des0", "des1", "des2", "des3", "des4", "facturas", "ncs", "nfs", "fanuladas", "nanuladas", "rmfs",
    "igtf_bf", "igtf_if", "igtf_bn", "igtf_in", "divisas" };
static const char *contadores[] = { "factura", "tfactura", "nc", "tnc", "nf", "tnf", "fanulada", "nanulada",
    "rmf", "trmf", "tz" };
#define NUM(a) (int)(sizeof a / sizeof *a)

/* ---- state ---- */

static long leer(const char *k)
{
    char c[96];
    snprintf(c, sizeof c, DISPOSITIVO ".%s", k);
    return estado_leer(c, 0);
}

static void guardar(const char *k, long v)
{
    char c[96];
    snprintf(c, sizeof c, DISPOSITIVO ".%s", k);
    estado_guardar(c, v);
}

static void sumar(const char *k, long d)
{
    char c[96];
    snprintf(c, sizeof c, DISPOSITIVO ".%s", k);
    estado_sumar(c, d);
}

/* A value of Z report z's record, or the current one when z is 0. */
static long dato(long z, const char *k)
{
    char c[96];
    if (!z)
        return leer(k);
    snprintf(c, sizeof c, "z%ld.%s", z, k);
    return leer(c);
}

static long ranura(const char *prefijo, int r)
{
    char c[32];
    snprintf(c, sizeof c, "%s%d", prefijo, r);
    return leer(c);
}

static void sumar_ranura(const char *prefijo, int r, long d)
{
    char c[32];
    snprintf(c, sizeof c, "%s%d", prefijo, r);
    sumar(c, d);
}

static long ahora(void)
{
    return (long)time(NULL) + leer("desfase");
}

/* ddMMyyyyHHmm, as the printer's records carry it; zeros for "never". */
static void fecha_hora(char *s, long t)
{
    time_t tt = (time_t)t;
    struct tm tm;
    if (!t) {
        strcpy(s, "000000000000");
        return;
    }
    localtime_r(&tt, &tm);
    strftime(s, 13, "%d%m%Y%H%M", &tm);
}

static long iva(long base, int r)
{
    double v = (double)base * tasas[r] / 10000.0;
    return (long)(v < 0 ? v - 0.5 : v + 0.5);
}

static long igtf(long base)
{
    return (base * TASA_IGTF + 5000) / 10000;
}

static long total_documento(void)
{
    long total = 0;
    int r;
    for (r = 0; r < 5; r++)
        total += ranura("doc.base", r) + iva(ranura("doc.base", r), r);
    return total + igtf(leer("doc.igtf"));
}

static void borrar_documento(void)
{
    int r;
    char c[32];
    for (r = 0; r < 5; r++) {
        snprintf(c, sizeof c, "doc.base%d", r);
        guardar(c, 0);
        snprintf(c, sizeof c, "doc.des%d", r);
        guardar(c, 0);
    }
    guardar("doc.items", 0);
    guardar("doc.igtf", 0);
    guardar("documento", 0);
}

/* ---- text of the caller's buffers ---- */

/* Reads up to n characters of a UTF-8 buffer as Latin-1 bytes (others as '?') into d; returns the
   count. Then leaves the buffer as one byte per character, for Mono's rebuilding of the string. */
static int tomar(char *buffer, uint32_t n, byte *d, int maximo)
{
    byte *s = (byte *)buffer, *w = (byte *)buffer;
    int k = 0, ascii = 1;
    if (!buffer)
        return 0;
    while (*s) {
        unsigned int c = *s++;
        if (c >= 0xC0) {
            int extra = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : 1;
            c &= 0x3F >> extra;
            while (extra-- && (*s & 0xC0) == 0x80)
                c = (c << 6) | (*s++ & 0x3F);
        }
        if (c >= 0x80)
            ascii = 0;
        if ((uint32_t)k < n && k < maximo)
            d[k++] = c > 0xFF ? '?' : (byte)c;
        *w++ = c >= 0x80 ? '?' : (byte)c;
    }
    if (!ascii)
        *w = 0;
    return k;
}

/* ---- the reply ---- */

static void responder(const char *formato, ...)
{
    va_list args;
    if (ncampos >= MAX_CAMPOS)
        return;
    va_start(args, formato);
    vsnprintf((char *)campos[ncampos], MAX_CAMPO, formato, args);
    va_end(args);
    largo_campo[ncampos] = (int)strlen((char *)campos[ncampos]);
    ncampos++;
}

static const char *pieza(int i)
{
    return i < npiezas ? (const char *)piezas[i] : "";
}

/* A field of n digits (n 0: the whole field); -1 if it is anything else. */
static long numero(const char *s, int n)
{
    long v = 0;
    int i, l = (int)strlen(s);
    if (n == 0)
        n = l;
    if (l < n || n == 0)
        return -1;
    for (i = 0; i < n; i++) {
        if (s[i] < '0' || s[i] > '9')
            return -1;
        v = v * 10 + (s[i] - '0');
    }
    return v;
}

/* ---- commands ---- */

static uint32_t item(char cmd)
{
    long monto = numero(pieza(3), 0);
    int r = pieza(4)[0] - '0', documento = (int)leer("documento");
    if ((documento != 1 && documento != 2) || monto <= 0 || r < 0 || r > 3 || pieza(4)[1])
        return ERROR_NAK;
    if (cmd == '[' || cmd == '`') {
        sumar_ranura("doc.base", r, -monto);
        sumar_ranura("doc.des", r, monto);
    } else {
        /* A line of kind '0' is one taken back: it comes off the document at its rate. */
        sumar_ranura("doc.base", r, pieza(1)[0] == '0' ? -monto : monto);
        sumar("doc.items", 1);
    }
    return 0;
}

static uint32_t descuento_recargo(int signo)
{
    long montos[5];
    int r, documento = (int)leer("documento");
    if (documento != 1 && documento != 2)
        return ERROR_NAK;
    for (r = 0; r < 5; r++) {
        montos[r] = r == 4 && npiezas < 7 ? 0 : numero(pieza(r + 2), 12);
        if (montos[r] < 0)
            return ERROR_NAK;
    }
    for (r = 0; r < 5; r++) {
        sumar_ranura("doc.base", r, signo * montos[r]);
        if (signo < 0)
            sumar_ranura("doc.des", r, montos[r]);
    }
    return 0;
}

static uint32_t cerrar(void)
{
    long documento = leer("documento"), t = ahora(), base = leer("doc.igtf");
    int r;
    if (documento == 1) {
        guardar("factura", leer("factura") + 1);
        guardar("tfactura", t);
        sumar("facturas", 1);
        for (r = 0; r < 5; r++) {
            sumar_ranura("venta", r, ranura("doc.base", r));
            sumar_ranura("des", r, ranura("doc.des", r));
        }
        sumar("igtf_bf", base);
        sumar("igtf_if", igtf(base));
        sumar("divisas", base);
    } else if (documento == 2) {
        guardar("nc", leer("nc") + 1);
        guardar("tnc", t);
        sumar("ncs", 1);
        for (r = 0; r < 5; r++) {
            sumar_ranura("dev", r, ranura("doc.base", r));
            sumar_ranura("des", r, ranura("doc.des", r));
        }
        sumar("igtf_bn", base);
        sumar("igtf_in", igtf(base));
    } else
        return ERROR_NAK;
    borrar_documento();
    return 0;
}

static uint32_t cancelar(void)
{
    long documento = leer("documento");
    if (documento == 1) {
        guardar("factura", leer("factura") + 1);
        guardar("fanulada", leer("factura"));
        sumar("fanuladas", 1);
    } else if (documento == 2) {
        guardar("nc", leer("nc") + 1);
        guardar("nanulada", leer("nc"));
        sumar("nanuladas", 1);
    }
    borrar_documento();
    return 0;
}

static void reporte_z(void)
{
    long z = leer("z") + 1;
    char c[96];
    int i;
    guardar("tz", ahora());
    for (i = 0; i < NUM(del_dia); i++) {
        snprintf(c, sizeof c, "z%ld.%s", z, del_dia[i]);
        guardar(c, leer(del_dia[i]));
        guardar(del_dia[i], 0);
    }
    for (i = 0; i < NUM(contadores); i++) {
        snprintf(c, sizeof c, "z%ld.%s", z, contadores[i]);
        guardar(c, leer(contadores[i]));
    }
    guardar("z", z);
}

/* "Y1"/"Y4": the fiscal memory record of Z report z (0: the day so far), '*'-separated with the
   fixed-width runs that VmaxComClass.ObtenerReporteMf reads. */
static void registro_mf(long z)
{
    char fz[13], ff[13], fa[13];
    long n = z ? z : leer("z");
    fecha_hora(fz, dato(z, "tz"));
    fecha_hora(ff, dato(z, "tfactura"));
    fecha_hora(fa, ahora());
    responder("%ld*%s%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%ld*%s%ld*%ld*2Bs." SERIAL
              "%s%ld*%ld*%ld*0*%d*%ld*%ld*%ld*%ld",
        n, fz, dato(z, "venta0"), dato(z, "venta1"), dato(z, "venta2"), dato(z, "venta3"), dato(z, "dev0"),
        dato(z, "dev1"), dato(z, "dev2"), dato(z, "dev3"), dato(z, "des0"), dato(z, "des1"), dato(z, "des2"),
        dato(z, "des3"), tasas[1], tasas[2], tasas[3], dato(z, "factura"), ff, dato(z, "facturas"), dato(z, "ncs"),
        fa, dato(z, "venta4"), dato(z, "dev4"), dato(z, "divisas"), TASA_IGTF, dato(z, "igtf_bf"),
        dato(z, "igtf_if"), dato(z, "igtf_bn"), dato(z, "igtf_in"));
}

/* "Y6"/"Y8": the same record as 53 '*'-separated fields, with the tax of each rate. */
static void registro_mf2(long z)
{
    char fz[13], ff[13], fn[13], fc[13], fr[13], fa[13], texto[MAX_CAMPO];
    const char *grupos[] = { "venta", "dev", "des" };
    int g, r, l;
    fecha_hora(fz, dato(z, "tz"));
    fecha_hora(ff, dato(z, "tfactura"));
    fecha_hora(fn, dato(z, "tnf"));
    fecha_hora(fc, dato(z, "tnc"));
    fecha_hora(fr, dato(z, "trmf"));
    fecha_hora(fa, ahora());
    l = snprintf(texto, sizeof texto, "%ld*%s", z ? z : leer("z"), fz);
    for (g = 0; g < 3; g++) {
        char c[16];
        for (r = 0; r < 4; r++) {
            snprintf(c, sizeof c, "%s%d", grupos[g], r);
            l += snprintf(texto + l, sizeof texto - l, "*%ld", dato(z, c));
        }
        for (r = 1; r < 4; r++) {
            snprintf(c, sizeof c, "%s%d", grupos[g], r);
            l += snprintf(texto + l, sizeof texto - l, "*%ld", iva(dato(z, c), r));
        }
    }
    snprintf(texto + l, sizeof texto - l,
        "*%ld*%ld*%ld*%ld*%s*%ld*%ld*%ld*%s*%ld*%ld*%ld*%ld*%s*%ld*%ld*%ld*%ld*%s*" SERIAL "*%s*%ld*%ld*%ld*0*%d*%ld*%ld*%ld*%ld",
        tasas[1], tasas[2], tasas[3], dato(z, "factura"), ff, dato(z, "facturas"), dato(z, "nfs"), dato(z, "nf"), fn,
        dato(z, "fanuladas"), dato(z, "fanulada"), dato(z, "ncs"), dato(z, "nc"), fc, dato(z, "nanuladas"),
        dato(z, "nanulada"), dato(z, "rmfs"), dato(z, "rmf"), fr, fa, dato(z, "venta4"), dato(z, "dev4"),
        dato(z, "divisas"), TASA_IGTF, dato(z, "igtf_bf"), dato(z, "igtf_if"), dato(z, "igtf_bn"),
        dato(z, "igtf_in"));
    responder("%s", texto);
}

static uint32_t reporte_y(char sub)
{
    long z = 0;
    char f[13];
    if (sub == '4' || sub == '8') {
        z = numero(pieza(1), 4);
        if (z < 1 || z > leer("z"))
            return ERROR_NAK;
    }
    switch (sub) {
    case '0':
        fecha_hora(f, ahora());
        responder("SENIAT    %-15s%ld*%ld*%ld*2Bolivares Bs.1" SERIAL "%s*%d", RIF, tasas[1], tasas[2], tasas[3], f,
            TASA_IGTF);
        return 0;
    case '1':
    case '4':
        registro_mf(z);
        return 0;
    case '3':
        responder("%ld*%ld*%ld*%ld", leer("factura"), leer("fanulada"), leer("nc"), leer("nanulada"));
        return 0;
    case '6':
    case '8':
        registro_mf2(z);
        return 0;
    }
    return ERROR_NAK;
}

/* "W0" by Z numbers, "W1" by dates ddMMyyyy: prints the fiscal memory report. */
static uint32_t reporte_mf(char sub)
{
    long desde = numero(pieza(1), 8), hasta = numero(pieza(2), 8);
    if (desde < 0 || hasta < 0)
        return ERROR_NAK;
    if (sub == '0' && (desde < 1 || desde > hasta || hasta > leer("z")))
        return ERROR_NAK;
    if (sub == '1' && (desde / 1000000 < 1 || desde / 1000000 > 31 || hasta / 1000000 < 1 || hasta / 1000000 > 31))
        return ERROR_NAK;
    if (sub != '0' && sub != '1')
        return ERROR_NAK;
    guardar("rmf", leer("rmf") + 1);
    guardar("trmf", ahora());
    sumar("rmfs", 1);
    return 0;
}

static uint32_t fijar_fecha_hora(void)
{
    long f = numero(pieza(1), 8), h = numero(pieza(2), 4);
    struct tm tm;
    memset(&tm, 0, sizeof tm);
    if (f < 0 || h < 0)
        return ERROR_NAK;
    tm.tm_mday = (int)(f / 1000000);
    tm.tm_mon = (int)(f / 10000 % 100) - 1;
    tm.tm_year = (int)(f % 10000) - 1900;
    tm.tm_hour = (int)(h / 100);
    tm.tm_min = (int)(h % 100);
    tm.tm_isdst = -1;
    if (tm.tm_mday < 1 || tm.tm_mday > 31 || tm.tm_mon < 0 || tm.tm_mon > 11 || tm.tm_hour > 23 || tm.tm_min > 59)
        return ERROR_NAK;
    guardar("desfase", (long)mktime(&tm) - (long)time(NULL));
    return 0;
}

static uint32_t procesar(void)
{
    byte c = piezas[0][0], s = piezas[0][1] ? piezas[0][1] : (byte)pieza(1)[0];
    long documento = leer("documento"), n;
    char f[13];
    switch (c) {
    case '_': /* status bytes: no flag set, the document state as a digit */
        memset(campos[0], 0, 8);
        campos[0][6] = (byte)('0' + documento);
        largo_campo[0] = 8;
        ncampos = 1;
        return 0;
    case 'e':
        responder("0");
        return 0;
    case 'c':
        responder("2.05");
        return 0;
    case '!':
        responder("058");
        responder("2");
        responder("5");
        responder("VMAX");
        responder("VMAX3");
        responder("%d", ANCHO);
        responder("2000");
        responder("8192");
        responder("%ld", 2000 - leer("z"));
        responder("8192");
        return 0;
    case '"':
        responder(SERIAL);
        responder("IMP1000001");
        responder("KIT1000001");
        responder("MA01000001");
        responder("MF01000001");
        return 0;
    case 'C':
        return fijar_fecha_hora();
    case 'f':
        fecha_hora(f, ahora());
        responder("%s", f);
        return 0;
    case 'J':
        responder("%d", ANCHO);
        return 0;
    case '&':
        responder("Comercio de Prueba C.A.");
        responder("Av. Principal, Caracas");
        responder(RIF);
        responder("%ld", tasas[1]);
        responder("%ld", tasas[2]);
        responder("%ld", tasas[3]);
        return 0;
    case 'F': /* line number (one digit), '1' header or '0' footer, text */
        n = numero(pieza(1), 1);
        if (n < 0 || (pieza(2)[0] != '0' && pieza(2)[0] != '1'))
            return ERROR_NAK;
        snprintf(encabezado[pieza(2)[0] - '0'][n], ANCHO + 1, "%s", pieza(3));
        return 0;
    case '(':
        n = numero(pieza(1), 0);
        if (n < 0 || n > 9 || (pieza(2)[0] != '0' && pieza(2)[0] != '1'))
            return ERROR_NAK;
        responder("%s", encabezado[pieza(2)[0] - '0'][n]);
        return 0;
    case ':':
        return numero(pieza(1), 0) < 0 || numero(pieza(2), 0) < 0 || numero(pieza(3), 0) < 0 ? ERROR_NAK : 0;
    case 'g':
        responder(SERIAL "%-16s00011008GB", RIF);
        return 0;
    case 'b':
    case 'U':
    case 'V':
        return 0;
    case ']':
        return numero(pieza(1), 1) < 0 ? ERROR_NAK : 0;
    case 'L': /* '&' and '1' invoice or '2' credit note: "<its number>*<last cancelled one>" */
        if (documento || pieza(1)[0] != '&' || (pieza(2)[0] != '1' && pieza(2)[0] != '2'))
            return ERROR_NAK;
        guardar("documento", pieza(2)[0] - '0');
        if (pieza(2)[0] == '1')
            responder("%ld*%ld", leer("factura") + 1, leer("fanulada"));
        else
            responder("%ld*%ld", leer("nc") + 1, leer("nanulada"));
        return 0;
    case 'N':
    case 'H':
    case 'R':
    case 'I':
    case '[':
    case '`':
        return item((char)c);
    case '\\':
        return descuento_recargo(-1);
    case '~':
        return descuento_recargo(1);
    case 'O': /* "O1" subtotal, "OT" with the IGTF base: the total in hundredths */
        if ((documento != 1 && documento != 2) || (s != '1' && s != 'T'))
            return ERROR_NAK;
        if (s == 'T') {
            if (numero(pieza(1), 0) < 0)
                return ERROR_NAK;
            guardar("doc.igtf", numero(pieza(1), 0));
        }
        responder("%ld", total_documento());
        return 0;
    case 0xC4: /* "T" with the IGTF base: total, each rate's base and tax, items, IGTF */
        if ((documento != 1 && documento != 2) || pieza(1)[0] != 'T' || numero(pieza(2), 0) < 0)
            return ERROR_NAK;
        guardar("doc.igtf", numero(pieza(2), 0));
        responder("%ld", total_documento());
        responder("%ld", ranura("doc.base", 0));
        for (n = 1; n < 4; n++) {
            responder("%ld", ranura("doc.base", (int)n));
            responder("%ld", iva(ranura("doc.base", (int)n), (int)n));
        }
        responder("%ld", ranura("doc.base", 4));
        responder("%ld", leer("doc.items"));
        responder("%ld", igtf(leer("doc.igtf")));
        return 0;
    case 'P':
    case 'a':
        return (documento != 1 && documento != 2) || numero(pieza(3), 0) <= 0 ? ERROR_NAK : 0;
    case 'Q':
        return cancelar();
    case 'M':
        return cerrar();
    case 'h':
        return numero(pieza(3), 8) < 1 ? ERROR_NAK : 0;
    case 'S':
        if (documento)
            return ERROR_NAK;
        guardar("documento", 3);
        return 0;
    case 'T':
        if (documento != 3)
            return ERROR_NAK;
        guardar("nf", leer("nf") + 1);
        guardar("tnf", ahora());
        sumar("nfs", 1);
        guardar("documento", 0);
        return 0;
    case 'X':
        return documento ? ERROR_NAK : 0;
    case 'Z':
        if (documento)
            return ERROR_NAK;
        reporte_z();
        return 0;
    case 'W':
        return reporte_mf((char)s);
    case 'Y':
        return reporte_y((char)s);
    case 0xB0: /* model code 1 (VCOM-IW), version, terminal id, MAC, build */
        responder("1");
        responder("1.3");
        responder(SERIAL);
        responder("00:1A:2B:3C:4D:5E");
        responder("7");
        return 0;
    case 0xB1: /* address, the network it was given, signal */
        responder("192.168.1.100");
        responder("%s", red);
        responder("70");
        return 0;
    case 0xB3:
        responder("%s", url);
        return 0;
    case 0xB4:
        return 0;
    case 0xB5: /* FS, network name, FS, password */
        if (!pieza(2)[0])
            return ERROR_NAK;
        snprintf(red, sizeof red, "%s", pieza(2));
        return 0;
    case 0xB7: /* FS and the URL whole, as a VCOM-IW takes it */
        if (!pieza(2)[0])
            return ERROR_NAK;
        snprintf(url, sizeof url, "%s", pieza(2));
        return 0;
    case 0xB8:
    case 0xBE:
        return pieza(2)[0] ? 0 : ERROR_NAK;
    case 0xBF: /* the networks in reach: the one it was given */
        responder("%s", red);
        return 0;
    }
    return ERROR_NAK;
}

/* ---- the journal ---- */

static void anotar(uint32_t error)
{
    char linea[MAX_PIEZAS * MAX_PIEZA * 4 + 16];
    int i, j, l = 0;
    for (i = 0; i < npiezas; i++) {
        if (i)
            linea[l++] = '|';
        for (j = 0; j < largo_pieza[i]; j++) {
            byte b = piezas[i][j];
            if (b < 0x20 || b == 0x7F)
                l += sprintf(linea + l, "<%02X>", b);
            else if (b >= 0x80) {
                linea[l++] = (char)(0xC0 | (b >> 6));
                linea[l++] = (char)(0x80 | (b & 0x3F));
            } else
                linea[l++] = (char)b;
        }
    }
    linea[l] = 0;
    diario(DISPOSITIVO, "%s%s", linea, error ? " (NAK)" : "");
}

/* ---- entry points ---- */

void GetApiVersion(char *szVersion)
{
    const char *version = "vmax3fpi 3.0 (stand-in)";
    size_t n = szVersion ? strlen(szVersion) : 0, v = strlen(version);
    if (szVersion)
        memcpy(szVersion, version, v < n ? v : n);
}

uint32_t OpenSerialPort(uint16_t wSerialPort, uint32_t dwBaudRate)
{
    diario(DISPOSITIVO, "OpenSerialPort COM%u %u", wSerialPort, dwBaudRate);
    puerto_abierto = wSerialPort != 0;
    return puerto_abierto ? 0 : ERROR_PUERTO;
}

uint32_t CloseSerialPort(void)
{
    diario(DISPOSITIVO, "CloseSerialPort");
    puerto_abierto = 0;
    return 0;
}

void NewMessage(void)
{
    npiezas = 0;
}

uint32_t AddMessageField(char *szField, uint32_t lFieldLength)
{
    if (npiezas >= MAX_PIEZAS)
        return ERROR_NAK;
    largo_pieza[npiezas] = tomar(szField, lFieldLength, piezas[npiezas], MAX_PIEZA);
    piezas[npiezas][largo_pieza[npiezas]] = 0;
    npiezas++;
    return 0;
}

uint32_t AddFieldSeparator(void)
{
    if (npiezas >= MAX_PIEZAS)
        return ERROR_NAK;
    piezas[npiezas][0] = FS;
    piezas[npiezas][1] = 0;
    largo_pieza[npiezas++] = 1;
    return 0;
}

uint32_t SendSerialMessage(int32_t timeout)
{
    int i;
    (void)timeout;
    if (!puerto_abierto)
        return ERROR_PUERTO;
    largo_enviado = 0;
    enviado[largo_enviado++] = STX;
    for (i = 0; i < npiezas; i++) {
        memcpy(enviado + largo_enviado, piezas[i], largo_pieza[i]);
        largo_enviado += largo_pieza[i];
    }
    enviado[largo_enviado++] = ETX;
    ncampos = 0;
    ultimo_error = npiezas ? procesar() : ERROR_NAK;
    if (ultimo_error)
        ncampos = 0;
    anotar(ultimo_error);
    largo_recibido = 0;
    recibido[largo_recibido++] = STX;
    for (i = 0; i < ncampos; i++) {
        if (i)
            recibido[largo_recibido++] = FS;
        memcpy(recibido + largo_recibido, campos[i], largo_campo[i]);
        largo_recibido += largo_campo[i];
    }
    recibido[largo_recibido++] = ETX;
    return 0;
}

uint32_t GetCommunicationState(void)
{
    return 0;
}

uint32_t GetLastCommError(void)
{
    return ultimo_error;
}

uint32_t GetResponseField(byte *szField, uint32_t *lFieldLength, uint32_t lAnswerField)
{
    if (lAnswerField < 1 || lAnswerField > (uint32_t)ncampos) {
        *lFieldLength = 0;
        szField[0] = 0;
        return 1;
    }
    *lFieldLength = (uint32_t)largo_campo[lAnswerField - 1];
    memcpy(szField, campos[lAnswerField - 1], *lFieldLength);
    szField[*lFieldLength] = 0;
    return 0;
}

/* Bytes of the reply's data (its fields joined with FS), numbered from 1. */
uint32_t GetResponseBytes(byte *szField, uint32_t lIndex, uint32_t lLength)
{
    uint32_t datos = largo_recibido - 2;
    if (lIndex < 1 || lIndex - 1 + lLength > datos)
        return 1;
    memcpy(szField, recibido + lIndex, lLength);
    return 0;
}

uint32_t GetSentFrame(byte *szFrame, uint32_t *lFrameLength)
{
    memcpy(szFrame, enviado, largo_enviado);
    *lFrameLength = largo_enviado;
    return 0;
}

uint32_t GetReceivedFrame(byte *szFrame, uint32_t *lFrameLength)
{
    memcpy(szFrame, recibido, largo_recibido);
    *lFrameLength = largo_recibido;
    return 0;
}

/* The .NET Framework's registry key of that version: present on a healthy host. */
int32_t CheckRegistryKeyExistance(char *szVersion)
{
    byte v[64];
    return tomar(szVersion, sizeof v, v, sizeof v) > 0;
}

/* The text for the printer: ASCII as is, any other character as '?', into the caller's buffer. */
void CharSubstitution(char *szInString, char *szOutString)
{
    byte texto[MAX_PIEZA];
    int n = tomar(szInString, MAX_PIEZA, texto, MAX_PIEZA), i, largo = szOutString ? (int)strlen(szOutString) : 0;
    for (i = 0; i < n && i < largo; i++)
        szOutString[i] = texto[i] < 0x80 ? (char)texto[i] : '?';
}

uint16_t Fletcher16(char *szField, uint32_t lFieldLength, char *parm)
{
    byte texto[MAX_PIEZA], p[MAX_PIEZA];
    uint16_t suma1 = 0, suma2 = 0;
    int n = tomar(szField, lFieldLength, texto, MAX_PIEZA), i;
    tomar(parm, 0, p, 0);
    for (i = 0; i < n; i++) {
        suma1 = (uint16_t)((suma1 + texto[i]) % 255);
        suma2 = (uint16_t)((suma2 + suma1) % 255);
    }
    return (uint16_t)((suma2 << 8) | suma1);
}
