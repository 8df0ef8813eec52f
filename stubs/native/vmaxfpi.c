/* Stand-in (not the vendor's library) for vmaxfpi.dll, the library of the OKI 28F/28DF fiscal
   printer that the OkiDominicana driver calls (vmax3fpi.dll, of VmaxComVe, is another library). It
   exports the functions OkiDominicana.cs declares and answers as a healthy, idle printer. A message
   is built field by field (field 1: the command's two bytes, field 2: its extension's two bytes) and
   sent by SendSerialMessage; GetLastCommError is then 0, or 1 when the printer refuses it (a line
   with zero quantity, a line, subtotal, payment or close with no document open, a close not fully
   paid, a document opened over another). The answer fields are read with GetMessageField from 1: the
   command, its extension, two status fields, then the data from field 5. Under Mono a field is cut
   at its first NUL, so an extension "\0" + byte arrives as two zeros (see the document kinds below). Its journal has one line
   per port call and per message; the state file keeps the counters (invoices, credit notes, Z
   reports, the day's sales) and the open document with its subtotal (each line with its tax) and
   payments. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "dispositivo.h"

#define D "vmaxfpi"
#define MAX_CAMPOS 32
#define LARGO_CAMPO 256

static char campos[MAX_CAMPOS][LARGO_CAMPO];
static int largos[MAX_CAMPOS];
static int n_campos;
static char respuesta[MAX_CAMPOS][LARGO_CAMPO];
static int n_respuesta;
static int ultimo_error;

int OpenSerialPort(int puerto, int velocidad)
{
    diario(D, "OpenSerialPort %d %d", puerto, velocidad);
    return 0;
}

int CloseSerialPort(void)
{
    diario(D, "CloseSerialPort");
    return 0;
}

void PurgeMessage(void)
{
    n_campos = 0;
}

int AddMessageField(const char *szField, int lFieldLength)
{
    int largo = lFieldLength < LARGO_CAMPO - 1 ? lFieldLength : LARGO_CAMPO - 1;
    if (n_campos >= MAX_CAMPOS || largo < 0)
        return 1;
    memcpy(campos[n_campos], szField, largo);
    campos[n_campos][largo] = '\0';
    largos[n_campos++] = largo;
    return 0;
}

int GetCommunicationState(void)
{
    return 0;
}

int GetLastCommError(void)
{
    return ultimo_error;
}

int GetMessageField(unsigned char *szField, int *lFieldLength, int lAnswerField)
{
    if (lAnswerField < 1 || lAnswerField > n_respuesta) {
        *lFieldLength = 0;
        return 1;
    }
    *lFieldLength = (int)strlen(respuesta[lAnswerField - 1]);
    memcpy(szField, respuesta[lAnswerField - 1], *lFieldLength);
    return 0;
}

static void responder(const char *formato, long valor)
{
    snprintf(respuesta[n_respuesta++], LARGO_CAMPO, formato, valor);
}

static long campo_numero(int i)
{
    return i < n_campos ? atol(campos[i]) : 0;
}

/* Does the message on the printer's state; 0 when done, else 1. */
static int ejecutar(int x, int y, int tipo)
{
    long documento = estado_leer("vmaxfpi.documento", 0);
    time_t t = time(NULL);
    char fecha[16];

    if (x == 0x0A && y == 0x01) {
        /* Under Mono a string field reaches here cut at its first NUL, so the kind (the second byte
           of the extension, after a NUL) arrives as 0: a document naming the one it refers to (the
           last field) is then a credit note. */
        if (tipo == 0 && n_campos > 9 && largos[9] > 0)
            tipo = 2;
        if (documento != 0)
            return 1;
        estado_guardar("vmaxfpi.documento", tipo + 1);
        estado_guardar("vmaxfpi.subtotal", 0);
        estado_guardar("vmaxfpi.pagado", 0);
        return 0;
    }
    if (x == 0x0A && y == 0x02) {
        long cantidad = campo_numero(12), precio = campo_numero(13), tasa = campo_numero(14);
        if (documento == 0 || cantidad == 0)
            return 1;
        /* Thousandths by hundredths, plus the line's tax (the rate is the percentage), to the cent. */
        estado_sumar("vmaxfpi.subtotal", (tipo == 1 ? -1 : 1) * ((cantidad * precio * (100 + tasa) + 50000) / 100000));
        return 0;
    }
    if (x == 0x0A && y == 0x03) {
        if (documento == 0)
            return 1;
        responder("%ld", estado_leer("vmaxfpi.subtotal", 0));
        return 0;
    }
    if (x == 0x0A && y == 0x05) {
        if (documento == 0)
            return 1;
        estado_sumar("vmaxfpi.pagado", campo_numero(3));
        return 0;
    }
    if (x == 0x0A && y == 0x06) {
        long subtotal = estado_leer("vmaxfpi.subtotal", 0);
        if (documento == 0 || estado_leer("vmaxfpi.pagado", 0) < subtotal)
            return 1;
        if (documento == 3)
            estado_sumar("vmaxfpi.nc", 1);
        else {
            long nif = estado_sumar("vmaxfpi.factura", 1);
            if (estado_sumar("vmaxfpi.ventas", 1) == 1)
                estado_guardar("vmaxfpi.primera", nif);
            estado_sumar("vmaxfpi.total", subtotal);
        }
        estado_guardar("vmaxfpi.documento", 0);
        return 0;
    }
    if ((x == 0x08 || x == 0x02) && y == 0x05) {
        if (documento != 0)
            return 1;
        if (x == 0x02) {
            estado_sumar("vmaxfpi.z", 1);
            estado_guardar("vmaxfpi.ventas", 0);
            estado_guardar("vmaxfpi.primera", 0);
            estado_guardar("vmaxfpi.total", 0);
        }
        return 0;
    }
    if (x == 0x08 && y == 0x0A) {
        strftime(fecha, sizeof fecha, "%Y%m%d", localtime(&t));
        snprintf(respuesta[n_respuesta++], LARGO_CAMPO, "%s", fecha);
        strftime(fecha, sizeof fecha, "%H%M%S", localtime(&t));
        snprintf(respuesta[n_respuesta++], LARGO_CAMPO, "%s", fecha);
        responder("%04ld", estado_leer("vmaxfpi.z", 0));
        responder("%ld", estado_leer("vmaxfpi.ventas", 0));
        responder("%ld", estado_leer("vmaxfpi.nc", 0));
        responder("%ld", 0);
        responder("%08ld", estado_leer("vmaxfpi.primera", 0));
        responder("%08ld", estado_leer("vmaxfpi.factura", 0));
        responder("%ld", estado_leer("vmaxfpi.total", 0));
        responder("%ld", 0);
        return 0;
    }
    if (x == 0x04 && y == 0x02) {
        responder("  OKI%07ld  ", estado_leer("vmaxfpi.serial", 2800001));
        return 0;
    }
    return 1;
}

int SendSerialMessage(void)
{
    char linea[4096];
    size_t usado;
    int i, j;

    usado = snprintf(linea, sizeof linea, "SendSerialMessage");
    for (i = 0; i < n_campos && usado < sizeof linea - 8; i++) {
        if (i < 2) {
            usado += snprintf(linea + usado, sizeof linea - usado, " ");
            for (j = 0; j < largos[i]; j++)
                usado += snprintf(linea + usado, sizeof linea - usado, "%02x", (unsigned char)campos[i][j]);
        } else
            usado += snprintf(linea + usado, sizeof linea - usado, " \"%s\"", campos[i]);
    }
    diario(D, "%s", linea);

    n_respuesta = 0;
    if (n_campos < 2 || largos[0] != 2 || largos[1] != 2) {
        ultimo_error = 1;
        return 0;
    }
    memcpy(respuesta[0], campos[0], 3);
    memcpy(respuesta[1], campos[1], 3);
    strcpy(respuesta[2], "0000");
    strcpy(respuesta[3], "0000");
    n_respuesta = 4;
    ultimo_error = ejecutar((unsigned char)campos[0][0], (unsigned char)campos[0][1], (unsigned char)campos[1][1]);
    return 0;
}
