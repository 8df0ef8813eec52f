/* Stand-in helper shared by the native device stand-ins (not a vendor library):
   the journal of received commands and the small state file with the device counters. */
#ifndef DISPOSITIVO_H
#define DISPOSITIVO_H

/* Appends one line "dispositivo: texto" to the journal ($DIARIO_DISPOSITIVO, else dispositivo.log). */
void diario(const char *dispositivo, const char *formato, ...);
/* Reads a counter of the state file kept beside the journal; def when it is absent. */
long estado_leer(const char *clave, long def);
/* Writes a counter to the state file. */
void estado_guardar(const char *clave, long valor);
/* Adds delta to a counter and returns the new value. */
long estado_sumar(const char *clave, long delta);

#endif
