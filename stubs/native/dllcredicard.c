/* Stand-in for the card terminal's native library C:\pnp\dllcredicard.dll (not the vendor's code),
   reached through the <dllmap> of 001_dllcredicard/src/dllcredicard.dll.config. It has the 17
   functions that dllcredicard.vb declares; each String argument arrives as a char* buffer. It answers
   as an approving terminal: "code,message,receipt file,..." with code 00, and writes the receipt text
   file in the current folder. Open totals per card kind, the batch number and the last transaction
   are kept in the state file; closings reset the totals they cover. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "dispositivo.h"

#define DISPOSITIVO "dllcredicard"

/* Card kinds with their own open totals; a plain sale is not told apart, so only "cierre" covers it. */
static const char *tipos[] = { "credito", "debito", "amex", "venta" };
enum { CREDITO, DEBITO, AMEX, VENTA, TIPOS };

static char respuesta[1024];

static const char *texto(const char *s)
{
    return s ? s : "";
}

static void clave(char *destino, const char *tipo, const char *campo)
{
    sprintf(destino, DISPOSITIVO ".%s.%s", tipo, campo);
}

static void monto_texto(char *destino, long centimos)
{
    sprintf(destino, "%s%ld.%02ld", centimos < 0 ? "-" : "", labs(centimos) / 100, labs(centimos) % 100);
}

/* Writes the receipt file and answers "00,mensaje,archivo,datos" from a static buffer. */
static char *responder(const char *mensaje, const char *datos, const char *comprobante)
{
    char archivo[64];
    FILE *f;
    sprintf(archivo, "voucher%06ld.txt", estado_sumar(DISPOSITIVO ".comprobante", 1));
    f = fopen(archivo, "w");
    if (f) {
        fprintf(f, "%s\n%s", mensaje, comprobante);
        fclose(f);
    }
    snprintf(respuesta, sizeof respuesta, "00,%s,%s,%s", mensaje, archivo, datos);
    return respuesta;
}

static char *vender(const char *funcion, int tipo, char *track1, char *track2, char *cedula, char *vcc, char *monto, char *clase)
{
    char k[96], datos[128], comprobante[256], importe[32];
    long centimos = strtol(texto(monto), NULL, 10);
    long referencia = estado_sumar(DISPOSITIVO ".referencia", 1);
    diario(DISPOSITIVO, "%s %s,%s,%s,%s,%s,%s", funcion, texto(track1), texto(track2), texto(cedula), texto(vcc), texto(monto), texto(clase));
    clave(k, tipos[tipo], "cantidad");
    estado_sumar(k, 1);
    clave(k, tipos[tipo], "monto");
    estado_sumar(k, centimos);
    estado_guardar(DISPOSITIVO ".ultima.referencia", referencia);
    estado_guardar(DISPOSITIVO ".ultima.tipo", tipo);
    estado_guardar(DISPOSITIVO ".ultima.monto", centimos);
    estado_guardar(DISPOSITIVO ".ultima.anulada", 0);
    monto_texto(importe, centimos);
    sprintf(datos, "%06ld,%s,%s", referencia, importe, tipos[tipo]);
    sprintf(comprobante, "%s\nREFERENCIA %06ld\nMONTO %s\n", tipos[tipo], referencia, importe);
    return responder("APROBADA", datos, comprobante);
}

char *venta(char *track1, char *track2, char *cedula, char *vcc, char *monto, char *tipo)
{
    return vender("venta", VENTA, track1, track2, cedula, vcc, monto, tipo);
}

char *ventac(char *track1, char *track2, char *cedula, char *vcc, char *monto, char *tipo)
{
    return vender("ventac", CREDITO, track1, track2, cedula, vcc, monto, tipo);
}

char *ventad(char *track1, char *track2, char *cedula, char *vcc, char *monto, char *tipo)
{
    return vender("ventad", DEBITO, track1, track2, cedula, vcc, monto, tipo);
}

char *ventaa(char *track1, char *track2, char *cedula, char *vcc, char *monto, char *tipo)
{
    return vender("ventaa", AMEX, track1, track2, cedula, vcc, monto, tipo);
}

char *ventacr(char *track1, char *track2, char *cedula, char *vcc, char *monto, char *tipo)
{
    return vender("ventacr", CREDITO, track1, track2, cedula, vcc, monto, tipo);
}

/* The last transaction: "referencia,monto,tipo[,ANULADA]"; "000000,0.00," when there is none. */
static void ultima_texto(char *datos, char *comprobante)
{
    long referencia = estado_leer(DISPOSITIVO ".ultima.referencia", 0);
    char importe[32];
    const char *tipo = referencia ? tipos[estado_leer(DISPOSITIVO ".ultima.tipo", VENTA)] : "";
    const char *anulada = estado_leer(DISPOSITIVO ".ultima.anulada", 0) ? ",ANULADA" : "";
    monto_texto(importe, estado_leer(DISPOSITIVO ".ultima.monto", 0));
    sprintf(datos, "%06ld,%s,%s%s", referencia, importe, tipo, anulada);
    sprintf(comprobante, "%s\nREFERENCIA %06ld\nMONTO %s\n%s\n", tipo, referencia, importe, anulada);
}

/* Voids the last transaction when it is a sale not voided yet, taking it out of the open totals. */
char *anulacion(char *track1, char *track2, char *referencia)
{
    char k[96], datos[128], comprobante[256];
    diario(DISPOSITIVO, "anulacion %s,%s,%s", texto(track1), texto(track2), texto(referencia));
    if (estado_leer(DISPOSITIVO ".ultima.referencia", 0) && !estado_leer(DISPOSITIVO ".ultima.anulada", 0)) {
        const char *tipo = tipos[estado_leer(DISPOSITIVO ".ultima.tipo", VENTA)];
        clave(k, tipo, "cantidad");
        estado_sumar(k, -1);
        clave(k, tipo, "monto");
        estado_sumar(k, -estado_leer(DISPOSITIVO ".ultima.monto", 0));
        estado_guardar(DISPOSITIVO ".ultima.anulada", 1);
    }
    ultima_texto(datos, comprobante);
    return responder("ANULACION", datos, comprobante);
}

/* Summary or closing of the kinds from desde to hasta: "lote,cantidad,monto"; a closing resets them
   and moves the batch number. */
static char *totales(const char *funcion, const char *mensaje, int desde, int hasta, int cerrar)
{
    char k[96], datos[128], comprobante[512], importe[32];
    long cantidad = 0, monto = 0, lote;
    int i;
    size_t usado = 0;
    diario(DISPOSITIVO, "%s", funcion);
    for (i = desde; i <= hasta; i++) {
        long c, m;
        clave(k, tipos[i], "cantidad");
        c = estado_leer(k, 0);
        if (cerrar)
            estado_guardar(k, 0);
        clave(k, tipos[i], "monto");
        m = estado_leer(k, 0);
        if (cerrar)
            estado_guardar(k, 0);
        monto_texto(importe, m);
        usado += sprintf(comprobante + usado, "%s %ld %s\n", tipos[i], c, importe);
        cantidad += c;
        monto += m;
    }
    lote = cerrar ? estado_sumar(DISPOSITIVO ".lote", 1) : estado_leer(DISPOSITIVO ".lote", 0) + 1;
    monto_texto(importe, monto);
    sprintf(datos, "%06ld,%ld,%s", lote, cantidad, importe);
    return responder(mensaje, datos, comprobante);
}

char *emiterescr(void)
{
    return totales("emiterescr", "RESUMEN CREDITO", CREDITO, CREDITO, 0);
}

char *emiteresdb(void)
{
    return totales("emiteresdb", "RESUMEN DEBITO", DEBITO, DEBITO, 0);
}

char *emiteresam(void)
{
    return totales("emiteresam", "RESUMEN AMEX", AMEX, AMEX, 0);
}

char *cierre(void)
{
    return totales("cierre", "CIERRE", CREDITO, TIPOS - 1, 1);
}

char *cierrea(void)
{
    return totales("cierrea", "CIERRE AMEX", AMEX, AMEX, 1);
}

char *cierred(void)
{
    return totales("cierred", "CIERRE DEBITO", DEBITO, DEBITO, 1);
}

char *cierrec(void)
{
    return totales("cierrec", "CIERRE CREDITO", CREDITO, CREDITO, 1);
}

char *ultima(void)
{
    char datos[128], comprobante[256];
    diario(DISPOSITIVO, "ultima");
    ultima_texto(datos, comprobante);
    return responder("ULTIMA", datos, comprobante);
}

char *emitecopia(void)
{
    char datos[128], comprobante[256];
    diario(DISPOSITIVO, "emitecopia");
    ultima_texto(datos, comprobante);
    return responder("COPIA", datos, comprobante);
}

void config(void)
{
    diario(DISPOSITIVO, "config");
}
