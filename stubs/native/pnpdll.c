/* Stand-in for pnpdll.dll, the native library of the PnP (Mivolix PF220/PF300) fiscal printers
   (not the vendor's code). Every PF... entry point that the drivers declare: each takes its
   arguments as ANSI strings, writes one line to the device journal and answers as a healthy
   printer, "OK" when the command is taken and "ER" when a printer would refuse it (no open port,
   no open document, a line without description or quantity...). The data of the last request
   (status "N", "T", "W", serial, clock) is kept for PFultimo, in the layout the drivers cut:
     status N: estado,fiscal,ddmmyy,hhmmss,renglones(4),anulados(4),nofiscal(8),factura(8) at 43,
               nota de credito(8),Z(4) at 61
     status T: estado,fiscal,ddmmyy,hhmmss,factura(8),nota de credito(8) at 33,Z(4)
     status W: estado,fiscal,ddmmyy,hhmmss,factura,nota de credito,Z,tasa general,reducida,adicional
     serial:   estado,fiscal,serial(10) at 10,modelo
   Counters (last invoice, credit note, non-fiscal document, Z, cancelled documents), the open
   document and its total live in the state file under "pnpdll.*". Returned strings are allocated
   with malloc: the marshaller frees them. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "dispositivo.h"

/* Document open on the printer (pnpdll.documento). */
enum { NINGUNO = 0, FACTURA = 1, NOTA_CREDITO = 2, NO_FISCAL = 3 };

static int puerto = 0;
static char modelo[16] = "220";
static char ultimo[256] = "";

static long leer(const char *clave, long def)
{
    char k[64];
    snprintf(k, sizeof k, "pnpdll.%s", clave);
    return estado_leer(k, def);
}

static void guardar(const char *clave, long valor)
{
    char k[64];
    snprintf(k, sizeof k, "pnpdll.%s", clave);
    estado_guardar(k, valor);
}

static const char *texto(const char *s)
{
    return s ? s : "";
}

/* Journals "nombre("a", "b") = respuesta[ nota]", keeps the answer for PFultimo and hands it to
   the caller. */
static char *responder(const char *respuesta, const char *nota, const char *nombre, int nargs, ...)
{
    char linea[2048];
    size_t n;
    va_list args;
    int i;
    n = snprintf(linea, sizeof linea, "%s(", nombre);
    va_start(args, nargs);
    for (i = 0; i < nargs && n < sizeof linea; i++)
        n += snprintf(linea + n, sizeof linea - n, "%s\"%s\"", i ? ", " : "", texto(va_arg(args, const char *)));
    va_end(args);
    diario("pnpdll", "%s) = %s%s%s", linea, respuesta, nota ? " " : "", nota ? nota : "");
    snprintf(ultimo, sizeof ultimo, "%s", respuesta);
    return strdup(respuesta);
}

#define R0(resp, nota, nombre) responder(resp, nota, nombre, 0)
#define R(resp, nota, nombre, ...) \
    responder(resp, nota, nombre, (int)(sizeof((const char *[]){__VA_ARGS__}) / sizeof(const char *)), __VA_ARGS__)

/* "estado,fiscal,ddmmyy,hhmmss": the printer status (0000, healthy), the open document, the clock. */
static int cabecera(char *s, size_t largo)
{
    time_t t = time(NULL);
    struct tm *f = localtime(&t);
    return snprintf(s, largo, "0000,%04ld,%02d%02d%02d,%02d%02d%02d", leer("documento", NINGUNO),
                    f->tm_mday, f->tm_mon + 1, f->tm_year % 100, f->tm_hour, f->tm_min, f->tm_sec);
}

static int documento(void)
{
    return (int)leer("documento", NINGUNO);
}

static void abrir(int tipo)
{
    guardar("documento", tipo);
    guardar("renglones", 0);
    guardar("total", 0);
}

/* A printer with no open port answers nothing but an error. */
#define PUERTO(nombre, ...) \
    do { if (!puerto) return R("ER", "(puerto cerrado)", nombre, __VA_ARGS__); } while (0)
#define PUERTO0(nombre) \
    do { if (!puerto) return R0("ER", "(puerto cerrado)", nombre); } while (0)

char *PFabrepuerto(const char *numero)
{
    int n = atoi(texto(numero));
    puerto = n > 0 ? n : 0;
    return R(puerto ? "OK" : "ER", NULL, "PFabrepuerto", numero);
}

char *PFcierrapuerto(void)
{
    puerto = 0;
    return R0("OK", NULL, "PFcierrapuerto");
}

char *PFTipoImp(const char *tipo)
{
    snprintf(modelo, sizeof modelo, "%s", texto(tipo));
    return R("OK", NULL, "PFTipoImp", tipo);
}

char *PFabrefiscal(const char *razon, const char *rif)
{
    PUERTO("PFabrefiscal", razon, rif);
    if (documento() != NINGUNO)
        return R("ER", "(documento abierto)", "PFabrefiscal", razon, rif);
    abrir(FACTURA);
    return R("OK", NULL, "PFabrefiscal", razon, rif);
}

char *PFDevolucion(const char *razon, const char *rif, const char *comp, const char *maqui, const char *fecha, const char *hora)
{
    PUERTO("PFDevolucion", razon, rif, comp, maqui, fecha, hora);
    if (documento() != NINGUNO)
        return R("ER", "(documento abierto)", "PFDevolucion", razon, rif, comp, maqui, fecha, hora);
    abrir(NOTA_CREDITO);
    return R("OK", NULL, "PFDevolucion", razon, rif, comp, maqui, fecha, hora);
}

char *PFrenglon(const char *descripcion, const char *cantidad, const char *monto, const char *iva)
{
    double c = atof(texto(cantidad)), m = atof(texto(monto)), t = atof(texto(iva)) / 10000.0;
    int doc = documento();
    PUERTO("PFrenglon", descripcion, cantidad, monto, iva);
    if (doc != FACTURA && doc != NOTA_CREDITO)
        return R("ER", "(sin documento fiscal abierto)", "PFrenglon", descripcion, cantidad, monto, iva);
    if (!*texto(descripcion) || c == 0 || m < 0)
        return R("ER", "(renglon invalido)", "PFrenglon", descripcion, cantidad, monto, iva);
    guardar("renglones", leer("renglones", 0) + 1);
    /* The total is kept in ten-thousandths: quantity x price plus the line's tax. */
    guardar("total", leer("total", 0) + (long)(c * m * (1 + t) * 10000 + (c * m < 0 ? -0.5 : 0.5)));
    return R("OK", NULL, "PFrenglon", descripcion, cantidad, monto, iva);
}

char *PFDescuento(const char *edbarra, const char *monto)
{
    /* The amount is the percentage left to pay with six decimals: "90000000" is 90%. */
    double resto = atof(texto(monto)) / 100000000.0;
    int doc = documento();
    PUERTO("PFDescuento", edbarra, monto);
    if ((doc != FACTURA && doc != NOTA_CREDITO) || resto <= 0 || resto > 1)
        return R("ER", NULL, "PFDescuento", edbarra, monto);
    guardar("total", (long)(leer("total", 0) * resto + 0.5));
    return R("OK", NULL, "PFDescuento", edbarra, monto);
}

char *PFparcial(void)
{
    char nota[64];
    int doc = documento();
    PUERTO0("PFparcial");
    if (doc != FACTURA && doc != NOTA_CREDITO)
        return R0("ER", "(sin documento fiscal abierto)", "PFparcial");
    snprintf(nota, sizeof nota, "(subtotal %.2f)", leer("total", 0) / 10000.0);
    return R0("OK", nota, "PFparcial");
}

char *PFTfiscal(const char *edlinea)
{
    int doc = documento();
    PUERTO("PFTfiscal", edlinea);
    if (doc != FACTURA && doc != NOTA_CREDITO)
        return R("ER", "(sin documento fiscal abierto)", "PFTfiscal", edlinea);
    return R("OK", NULL, "PFTfiscal", edlinea);
}

char *PFPago(const char *descripcion, const char *monto)
{
    int doc = documento();
    PUERTO("PFPago", descripcion, monto);
    return R(doc == FACTURA ? "OK" : "ER", NULL, "PFPago", descripcion, monto);
}

/* Closes the open invoice or credit note, paid in full, and moves its counter; a document
   without lines stays open. */
char *PFtotal(void)
{
    char nota[96];
    int doc = documento();
    PUERTO0("PFtotal");
    if (doc != FACTURA && doc != NOTA_CREDITO)
        return R0("ER", "(sin documento fiscal abierto)", "PFtotal");
    if (leer("renglones", 0) == 0)
        return R0("ER", "(documento sin renglones)", "PFtotal");
    snprintf(nota, sizeof nota, "(%s %08ld cerrada, pago total %.2f)", doc == FACTURA ? "factura" : "nota de credito",
             estado_sumar(doc == FACTURA ? "pnpdll.factura" : "pnpdll.notacredito", 1),
             (double)((leer("total", 0) + 50) / 100) / 100.0);
    abrir(NINGUNO);
    return R0("OK", nota, "PFtotal");
}

char *PFCancelaDoc(const char *edlinea, const char *monto)
{
    PUERTO("PFCancelaDoc", edlinea, monto);
    if (documento() == NINGUNO)
        return R("OK", "(sin documento abierto)", "PFCancelaDoc", edlinea, monto);
    estado_sumar("pnpdll.anulados", 1);
    abrir(NINGUNO);
    return R("OK", "(documento anulado)", "PFCancelaDoc", edlinea, monto);
}

char *PFAbreNF(void)
{
    PUERTO0("PFAbreNF");
    if (documento() != NINGUNO)
        return R0("ER", "(documento abierto)", "PFAbreNF");
    abrir(NO_FISCAL);
    return R0("OK", NULL, "PFAbreNF");
}

char *PFLineaNF(const char *edlinea)
{
    PUERTO("PFLineaNF", edlinea);
    return R(documento() == NO_FISCAL ? "OK" : "ER", NULL, "PFLineaNF", edlinea);
}

char *PFCierraNF(void)
{
    char nota[64];
    PUERTO0("PFCierraNF");
    if (documento() != NO_FISCAL)
        return R0("ER", "(sin documento no fiscal abierto)", "PFCierraNF");
    snprintf(nota, sizeof nota, "(documento no fiscal %08ld cerrado)", estado_sumar("pnpdll.nofiscal", 1));
    abrir(NINGUNO);
    return R0("OK", nota, "PFCierraNF");
}

/* Reports X and Z are refused while a document is open; Z moves its counter. */
char *PFrepx(void)
{
    PUERTO0("PFrepx");
    return R0(documento() == NINGUNO ? "OK" : "ER", NULL, "PFrepx");
}

char *PFrepz(void)
{
    char nota[32];
    PUERTO0("PFrepz");
    if (documento() != NINGUNO)
        return R0("ER", "(documento abierto)", "PFrepz");
    snprintf(nota, sizeof nota, "(Z %04ld)", estado_sumar("pnpdll.z", 1));
    return R0("OK", nota, "PFrepz");
}

char *PFestatus(const char *edlinea)
{
    const char *tipo = texto(edlinea);
    int n;
    PUERTO("PFestatus", edlinea);
    n = cabecera(ultimo, sizeof ultimo);
    if (!strcmp(tipo, "N"))
        snprintf(ultimo + n, sizeof ultimo - n, ",%04ld,%04ld,%08ld,%08ld,%08ld,%04ld", leer("renglones", 0),
                 leer("anulados", 0), leer("nofiscal", 0), leer("factura", 0), leer("notacredito", 0), leer("z", 0));
    else if (!strcmp(tipo, "T"))
        snprintf(ultimo + n, sizeof ultimo - n, ",%08ld,%08ld,%04ld", leer("factura", 0), leer("notacredito", 0), leer("z", 0));
    else if (!strcmp(tipo, "W"))
        snprintf(ultimo + n, sizeof ultimo - n, ",%08ld,%08ld,%04ld,%04ld,%04ld,%04ld", leer("factura", 0),
                 leer("notacredito", 0), leer("z", 0), leer("tasa1", 1600), leer("tasa2", 800), leer("tasa3", 3100));
    diario("pnpdll", "PFestatus(\"%s\") = OK", tipo);
    return strdup("OK");
}

char *PFSerial(void)
{
    char *respuesta;
    PUERTO0("PFSerial");
    respuesta = R0("OK", NULL, "PFSerial");
    snprintf(ultimo, sizeof ultimo, "0000,%04ld,PNP%07ld,%s", leer("documento", NINGUNO), leer("serial", 1), modelo);
    return respuesta;
}

char *PFLeereloj(void)
{
    PUERTO0("PFLeereloj");
    cabecera(ultimo, sizeof ultimo);
    diario("pnpdll", "PFLeereloj() = OK");
    return strdup("OK");
}

/* The data of the last request. */
char *PFultimo(void)
{
    char *copia = strdup(ultimo);
    diario("pnpdll", "PFultimo() = %s", copia);
    return copia;
}

char *PFcambiatasa(const char *t1, const char *t2, const char *t3)
{
    PUERTO("PFcambiatasa", t1, t2, t3);
    if (documento() != NINGUNO)
        return R("ER", "(documento abierto)", "PFcambiatasa", t1, t2, t3);
    guardar("tasa1", atol(texto(t1)));
    guardar("tasa2", atol(texto(t2)));
    guardar("tasa3", atol(texto(t3)));
    return R("OK", NULL, "PFcambiatasa", t1, t2, t3);
}

/* "E|B|<base>": the IGTF base in cents, on which the open invoice or credit note's total grows by
   the IGTF at the rate kept as pnpdll.tasaigtf (hundredths of a percent, 3% unless set), rounded to
   the cent; any other command is taken as sent. */
char *PFComando(const char *c)
{
    int doc = documento();
    PUERTO("PFComando", c);
    if (!strncmp(texto(c), "E|B|", 4) && (doc == FACTURA || doc == NOTA_CREDITO))
        guardar("total", leer("total", 0) + (atol(texto(c) + 4) * leer("tasaigtf", 300) + 5000) / 10000 * 100);
    return R("OK", NULL, "PFComando", c);
}

/* Commands that change no counter: taken as sent. */
char *PFGaveta(void) { PUERTO0("PFGaveta"); return R0("OK", NULL, "PFGaveta"); }
char *PFCortar(void) { PUERTO0("PFCortar"); return R0("OK", NULL, "PFCortar"); }
char *PFSlipON(void) { PUERTO0("PFSlipON"); return R0("OK", NULL, "PFSlipON"); }
char *PFSLIPOFF(void) { PUERTO0("PFSLIPOFF"); return R0("OK", NULL, "PFSLIPOFF"); }
char *PFreset(void) { PUERTO0("PFreset"); return R0("OK", NULL, "PFreset"); }
char *PFVoltea(void) { PUERTO0("PFVoltea"); return R0("OK", NULL, "PFVoltea"); }
char *PFtoteconomico(void) { PUERTO0("PFtoteconomico"); return R0("OK", NULL, "PFtoteconomico"); }
char *PFDisplay950(const char *l) { PUERTO("PFDisplay950", l); return R("OK", NULL, "PFDisplay950", l); }
char *PFBarra(const char *b) { PUERTO("PFBarra", b); return R("OK", NULL, "PFBarra", b); }
char *PFCambtipoContrib(const char *t) { PUERTO("PFCambtipoContrib", t); return R("OK", NULL, "PFCambtipoContrib", t); }
char *PFcambiofecha(const char *f, const char *h) { PUERTO("PFcambiofecha", f, h); return R("OK", NULL, "PFcambiofecha", f, h); }
char *PFrepMemNF(const char *d, const char *h, const char *m) { PUERTO("PFrepMemNF", d, h, m); return R("OK", NULL, "PFrepMemNF", d, h, m); }
char *PFRepMemoriaNumero(const char *d, const char *h, const char *m) { PUERTO("PFRepMemoriaNumero", d, h, m); return R("OK", NULL, "PFRepMemoriaNumero", d, h, m); }
char *PFendoso(const char *c1, const char *c2, const char *c3, const char *t) { PUERTO("PFendoso", c1, c2, c3, t); return R("OK", NULL, "PFendoso", c1, c2, c3, t); }
char *PFvalida675(const char *c1, const char *c2, const char *c3, const char *c4) { PUERTO("PFvalida675", c1, c2, c3, c4); return R("OK", NULL, "PFvalida675", c1, c2, c3, c4); }
char *PFCheque2(const char *mon, const char *ben, const char *fec, const char *c1, const char *c2, const char *c3, const char *c4, const char *campo1, const char *campo2)
{
    PUERTO("PFCheque2", mon, ben, fec, c1, c2, c3, c4, campo1, campo2);
    return R("OK", NULL, "PFCheque2", mon, ben, fec, c1, c2, c3, c4, campo1, campo2);
}
