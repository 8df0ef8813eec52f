/* Stand-in helper shared by the native device stand-ins (not a vendor library):
   the journal of received commands and the small state file with the device counters. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "dispositivo.h"

static const char *ruta_diario(void)
{
    const char *ruta = getenv("DIARIO_DISPOSITIVO");
    return (ruta && *ruta) ? ruta : "dispositivo.log";
}

static void ruta_estado(char *ruta, size_t largo)
{
    snprintf(ruta, largo, "%s.estado", ruta_diario());
}

void diario(const char *dispositivo, const char *formato, ...)
{
    FILE *f = fopen(ruta_diario(), "a");
    va_list args;
    if (!f)
        return;
    fprintf(f, "%s: ", dispositivo);
    va_start(args, formato);
    vfprintf(f, formato, args);
    va_end(args);
    fputc('\n', f);
    fclose(f);
}

long estado_leer(const char *clave, long def)
{
    char ruta[4096], linea[512];
    size_t n = strlen(clave);
    long valor = def;
    FILE *f;
    ruta_estado(ruta, sizeof ruta);
    f = fopen(ruta, "r");
    if (!f)
        return def;
    while (fgets(linea, sizeof linea, f))
        if (strncmp(linea, clave, n) == 0 && linea[n] == '=')
            valor = strtol(linea + n + 1, NULL, 10);
    fclose(f);
    return valor;
}

void estado_guardar(const char *clave, long valor)
{
    char ruta[4096], linea[512], *resto = NULL;
    size_t n = strlen(clave), usado = 0;
    FILE *f;
    ruta_estado(ruta, sizeof ruta);
    f = fopen(ruta, "r");
    if (f) {
        while (fgets(linea, sizeof linea, f)) {
            size_t l = strlen(linea);
            if (strncmp(linea, clave, n) == 0 && linea[n] == '=')
                continue;
            resto = realloc(resto, usado + l + 1);
            memcpy(resto + usado, linea, l + 1);
            usado += l;
        }
        fclose(f);
    }
    f = fopen(ruta, "w");
    if (f) {
        if (resto)
            fputs(resto, f);
        fprintf(f, "%s=%ld\n", clave, valor);
        fclose(f);
    }
    free(resto);
}

long estado_sumar(const char *clave, long delta)
{
    long valor = estado_leer(clave, 0) + delta;
    estado_guardar(clave, valor);
    return valor;
}
