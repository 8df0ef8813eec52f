/* Stand-in for the Hasar fiscal printer library winfis32.dll (not the vendor's library), built as
   libwinfis32.so for the drivers Hassar and HassarPanama. It answers as a healthy, idle printer:
   MandaPaqueteFiscal gives 0 for an accepted command and -1 for a refused one, and UltimaRespuesta
   copies the reply of the last command into the caller's buffer, its fields split by 0x1C as the
   drivers' armaCadena reads them. Every call appends one line to the journal (0x1C shown as '|').
   Counters in the state file (keys "winfis32.*"):
     winfis32.documento  open document: 0 none, 1 invoice, 2 credit note, 3 non-fiscal
     winfis32.factura, winfis32.nc, winfis32.z, winfis32.nofiscal  last numbers, moved when the
     document is closed or the Z report is done; winfis32.serie  the printer's serial;
     winfis32.total  the open document's total in hundredths: lines "M" less lines "m", at their
     rates (global discounts not kept); the journal line of "E E" ends with it. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "dispositivo.h"

#define D "winfis32"
#define SEP '\x1c'
#define MAX_CAMPOS 16

static char respuesta[512] = "";
static char nota[48];

/* Splits a command on 0x1C; returns the number of fields. */
static int campos(const char *comando, char *copia, size_t largo, char **campo)
{
    int n = 0;
    char *p;
    snprintf(copia, largo, "%s", comando);
    campo[n++] = copia;
    for (p = copia; *p && n < MAX_CAMPOS; p++)
        if (*p == SEP) {
            *p = '\0';
            campo[n++] = p + 1;
        }
    return n;
}

/* The reply: the given fields joined by 0x1C. */
static void responde(int n, const char **campo)
{
    int i;
    size_t usado = 0;
    respuesta[0] = '\0';
    for (i = 0; i < n; i++)
        usado += snprintf(respuesta + usado, sizeof respuesta - usado, "%s%c", campo[i], i + 1 < n ? SEP : '\0');
}

static long documento(void)
{
    return estado_leer("winfis32.documento", 0);
}

int SetModoMivolix(void)
{
    diario(D, "SetModoMivolix()");
    return 0;
}

/* The handle is the port number. */
int OpenComFiscal(int port, int modo)
{
    diario(D, "OpenComFiscal(%d, %d)", port, modo);
    return port;
}

int CloseComFiscal(int nhandler)
{
    diario(D, "CloseComFiscal(%d)", nhandler);
    return 0;
}

/* Adds a line to the open document's total, or with signo -1 takes a returned one off: the
   quantity (three decimals) times the price, plus its rate (hundredths of a percent). The price
   has its decimals after a comma, else two implied ones. */
static void suma(const char *cantidad, const char *precio, const char *tasa, int signo)
{
    char copia[32], *coma;
    long centavos;
    snprintf(copia, sizeof copia, "%s", precio);
    if ((coma = strchr(copia, ',')) != NULL)
        *coma = '.';
    centavos = (long)(strtod(cantidad, NULL) / 1000 * strtod(copia, NULL) * (coma ? 100 : 1) + 0.5);
    estado_sumar("winfis32.total", signo * (centavos + (centavos * strtol(tasa, NULL, 10) + 5000) / 10000));
}

static int ejecuta(int n, char **c)
{
    char fac[16], nc[16], z[16], nf[16], serie[24];
    const char *estado[2] = { "0000", "0000" };
    long doc = documento();

    snprintf(fac, sizeof fac, "%08ld", estado_leer("winfis32.factura", 0));
    snprintf(nc, sizeof nc, "%08ld", estado_leer("winfis32.nc", 0));
    snprintf(z, sizeof z, "%04ld", estado_leer("winfis32.z", 0));
    snprintf(nf, sizeof nf, "%08ld", estado_leer("winfis32.nofiscal", 0));
    snprintf(serie, sizeof serie, "HAS%07ld", estado_leer("winfis32.serie", 1000123));
    responde(2, estado);

    switch (c[0][0]) {
    case '@': /* opens an invoice, or a credit note when its last field is "D" */
        if (doc != 0)
            return -1;
        estado_guardar("winfis32.documento", strcmp(c[n - 1], "D") == 0 ? 2 : 1);
        estado_guardar("winfis32.total", 0);
        return 0;
    case 'B': /* item: description, quantity, price, rate, kind ("m" a returned item) */
        if ((doc != 1 && doc != 2) || n < 5 || !*c[1] || strtol(c[2], NULL, 10) == 0)
            return -1;
        suma(c[2], c[3], c[4], n > 5 && strcmp(c[5], "m") == 0 ? -1 : 1);
        return 0;
    case 'D': /* global discount; with "C" in its fourth field, cancels the open document */
        if (n > 3 && strcmp(c[3], "C") == 0) {
            estado_guardar("winfis32.documento", 0);
            return 0;
        }
        return (doc == 1 || doc == 2) ? 0 : -1;
    case 'A': /* trailer line */
        return doc != 0 ? 0 : -1;
    case 'E': /* "E A" starts the trailer, "E E" closes the fiscal document */
        if (doc != 1 && doc != 2)
            return -1;
        if (n > 1 && strcmp(c[1], "E") == 0) {
            estado_sumar(doc == 1 ? "winfis32.factura" : "winfis32.nc", 1);
            snprintf(nota, sizeof nota, " (total %.2f)", estado_leer("winfis32.total", 0) / 100.0);
            estado_guardar("winfis32.documento", 0);
        }
        return 0;
    case 'H': /* opens a non-fiscal document */
        if (doc != 0)
            return -1;
        estado_guardar("winfis32.documento", 3);
        return 0;
    case 'I':
        return doc == 3 ? 0 : -1;
    case 'J':
        if (doc != 3)
            return -1;
        estado_sumar("winfis32.nofiscal", 1);
        estado_guardar("winfis32.documento", 0);
        return 0;
    case '9': /* "9 X" X report, "9 Z" Z report */
        if (doc != 0)
            return -1;
        if (n > 1 && strcmp(c[1], "Z") == 0)
            estado_sumar("winfis32.z", 1);
        return 0;
    case '8': { /* counters: 7 and 9 the last invoice, 8 the last credit note, 10 the last
                   non-fiscal document, 11 the last Z report */
        const char *r[12] = { "0000", "0000", "8", "0", "0", "0", "0", fac, nc, fac, nf, z };
        responde(12, r);
        return 0;
    }
    case '*': { /* status: 5 the open document, 6 the last credit note */
        char abierto[4];
        const char *r[7] = { "0000", "0000", "*", "0", "0", abierto, nc };
        snprintf(abierto, sizeof abierto, "%ld", doc);
        responde(7, r);
        return 0;
    }
    case 's': { /* 5 the serial */
        const char *r[6] = { "0000", "0000", "s", "0", "0", serie };
        responde(6, r);
        return 0;
    }
    case '{': /* drawer */
        return 0;
    default:
        return -1;
    }
}

int MandaPaqueteFiscal(int nhandler, const char *comando)
{
    char copia[512], visto[512], *c[MAX_CAMPOS];
    size_t i;
    int r = -1;
    snprintf(visto, sizeof visto, "%s", comando ? comando : "");
    for (i = 0; visto[i]; i++)
        if (visto[i] == SEP)
            visto[i] = '|';
    nota[0] = '\0';
    if (comando && *comando)
        r = ejecuta(campos(comando, copia, sizeof copia, c), c);
    diario(D, "MandaPaqueteFiscal(%d, \"%s\")%s", nhandler, visto, nota);
    return r;
}

int UltimaRespuesta(int nhandler, unsigned char *comando)
{
    diario(D, "UltimaRespuesta(%d)", nhandler);
    if (comando)
        memcpy(comando, respuesta, strlen(respuesta) + 1);
    return 0;
}
