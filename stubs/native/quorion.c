/* Stand-in (not the vendor's library) for quorion.dll, the library of the Quorion QPrint MF fiscal
   printer that the Quorion driver calls. It exports the functions Quorion.cs declares and answers as
   a healthy, idle printer: 0 for a command done, -1 for one the printer refuses (a line with zero
   quantity, or a line, subtotal, discount, payment or close with no document of its kind open, or a
   document opened over another). SendCommand takes the two-character command and its ';'-separated
   fields in trama, and writes the reply over trama ("F0;3": the status, '|'-separated, with the
   serial at 17, last credit note at 20, last invoice at 21 and last Z at 22). Its journal has one
   line per call; the state file keeps those counters and the open document. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "dispositivo.h"

#define D "quorion"
#define NINGUNO 0
#define FACTURA 1
#define NOTA_CREDITO 2
#define NO_FISCAL 3

int OpenComPort(int port, int baudrate)
{
    diario(D, "OpenComPort %d %d", port, baudrate);
    return 0;
}

int CloseComPort(void)
{
    diario(D, "CloseComPort");
    return 0;
}

int OpenIPPort(int ip0, int ip1, int ip2, int ip3, int reg)
{
    diario(D, "OpenIPPort %d.%d.%d.%d %d", ip0, ip1, ip2, ip3, reg);
    return 0;
}

int CloseIPPort(void)
{
    diario(D, "CloseIPPort");
    return 0;
}

int GetVer(unsigned char *ver)
{
    diario(D, "GetVer");
    strcpy((char *)ver, "quorion stand-in 1.0");
    return 0;
}

/* Opens a document of the given kind when none is open. */
static int abrir(long tipo)
{
    if (estado_leer("quorion.documento", NINGUNO) != NINGUNO)
        return -1;
    estado_guardar("quorion.documento", tipo);
    return 0;
}

/* Closes the open document when it is of the given kind, moving its counter. */
static int cerrar(long tipo, const char *contador)
{
    if (estado_leer("quorion.documento", NINGUNO) != tipo)
        return -1;
    if (contador)
        estado_sumar(contador, 1);
    estado_guardar("quorion.documento", NINGUNO);
    return 0;
}

static int abierto(void)
{
    long documento = estado_leer("quorion.documento", NINGUNO);
    return documento == FACTURA || documento == NOTA_CREDITO;
}

int SendCommand(const char *cmd, unsigned char *trama)
{
    char *campos = (char *)trama;
    const char *cantidad;
    int sub = atoi(campos);
    int cod = -1;

    diario(D, *campos ? "SendCommand %s %s" : "SendCommand %s", cmd, campos);
    if (strcmp(cmd, "F0") == 0) {
        if (strcmp(campos, "3") == 0) {
            char respuesta[512] = "";
            int i;
            for (i = 0; i <= 22; i++) {
                char campo[32] = "0";
                if (i == 0)
                    snprintf(campo, sizeof campo, "%ld", estado_leer("quorion.documento", NINGUNO));
                else if (i == 17)
                    snprintf(campo, sizeof campo, "QMF%07ld", estado_leer("quorion.serial", 1000001));
                else if (i == 20)
                    snprintf(campo, sizeof campo, "%08ld", estado_leer("quorion.nc", 0));
                else if (i == 21)
                    snprintf(campo, sizeof campo, "%08ld", estado_leer("quorion.factura", 0));
                else if (i == 22)
                    snprintf(campo, sizeof campo, "%04ld", estado_leer("quorion.z", 0));
                if (i > 0)
                    strcat(respuesta, "|");
                strcat(respuesta, campo);
            }
            strcpy(campos, respuesta);
            return 0;
        }
        cod = 0;
    } else if (strcmp(cmd, "F1") == 0) {
        if (sub == 1)
            cod = abrir(NO_FISCAL);
        else if (sub == 3)
            cod = estado_leer("quorion.documento", NINGUNO) == NO_FISCAL ? 0 : -1;
        else if (sub == 2)
            cod = cerrar(NO_FISCAL, "quorion.nofiscal");
    } else if (strcmp(cmd, "F2") == 0) {
        switch (sub) {
        case 1: cod = abrir(FACTURA); break;
        case 12: cod = abrir(NOTA_CREDITO); break;
        case 3:
            cantidad = strrchr(campos, ';');
            cod = abierto() && cantidad && atof(cantidad + 1) != 0 ? 0 : -1;
            break;
        case 4: case 6: cod = abierto() ? 0 : -1; break;
        case 2: cod = cerrar(FACTURA, "quorion.factura"); break;
        case 13: cod = cerrar(NOTA_CREDITO, "quorion.nc"); break;
        case 5:
            if (strcmp(campos, "5;4") == 0) {
                estado_guardar("quorion.documento", NINGUNO);
                cod = 0;
            } else
                cod = abierto() ? 0 : -1;
            break;
        }
    } else if (strcmp(cmd, "F3") == 0) {
        if (estado_leer("quorion.documento", NINGUNO) == NINGUNO) {
            if (strcmp(campos, "1") == 0)
                estado_sumar("quorion.z", 1);
            cod = 0;
        }
    } else if (strcmp(cmd, "U4") == 0 || strcmp(cmd, "U5") == 0)
        cod = 0;
    campos[0] = '\0';
    return cod;
}
