/* Shared part of the Windows Mobile device stand-in (ossvcs.c, phone.c, coredll.c, cellcore.c):
 * reads what the phone holds from the device file named by RENVAREN_DEVICE, and appends each
 * request the library makes to the log named by RENVAREN_DEVICE_LOG. README gives the format. */
#ifndef DEVICE_H
#define DEVICE_H

#include <stdint.h>

#define DEVICE_LINE 1024
#define DEVICE_FIELDS 10

/* Calls back with the '|'-separated fields of each "key=..." line of the device file, in file
 * order; returns the number of such lines. */
int device_each(const char *key, void (*found)(char **fields, int count, void *arg), void *arg);
/* The first field of the first "key=..." line, or "" (the buffer is the caller's). */
const char *device_value(const char *key, char *buf, int size);
/* A UTF-16 copy of a UTF-8 string, taken with malloc. */
uint16_t *device_wstr(const char *utf8);
/* A UTF-8 copy of a UTF-16 string, into buf ("" for NULL). */
const char *device_utf8(const uint16_t *wstr, char *buf, int size);
/* Appends one line to the request log. */
void device_log(const char *format, ...);

#endif

/* TAPI variable-size structures start with dwTotalSize, dwNeededSize and dwUsedSize. */
typedef struct { uint32_t dwTotalSize, dwNeededSize, dwUsedSize; } VARSTRUCT;
/* Appends a UTF-16 string to the structure when it fits, setting its size and offset fields
 * (sizes in bytes, null included); dwNeededSize grows in any case. */
void device_varstring(VARSTRUCT *vs, uint32_t *size, uint32_t *offset, const char *utf8);
