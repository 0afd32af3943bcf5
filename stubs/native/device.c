/* Shared part of the Windows Mobile device stand-in: the device file and the request log. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "device.h"

int device_each(const char *key, void (*found)(char **fields, int count, void *arg), void *arg)
{
	const char *path = getenv("RENVAREN_DEVICE");
	FILE *f = path ? fopen(path, "r") : NULL;
	if (!f)
		return 0;

	char line[DEVICE_LINE];
	size_t keyLength = strlen(key);
	int n = 0;
	while (fgets(line, sizeof line, f))
	{
		line[strcspn(line, "\r\n")] = 0;
		if (strncmp(line, key, keyLength) != 0 || line[keyLength] != '=')
			continue;

		char *fields[DEVICE_FIELDS];
		int count = 0;
		char *p = line + keyLength + 1;
		fields[count++] = p;
		while (count < DEVICE_FIELDS && (p = strchr(p, '|')) != NULL)
		{
			*p++ = 0;
			fields[count++] = p;
		}
		n++;
		if (found)
			found(fields, count, arg);
	}
	fclose(f);
	return n;
}

struct first { char *buf; int size; int done; };

static void take_first(char **fields, int count, void *arg)
{
	struct first *first = arg;
	if (!first->done)
		snprintf(first->buf, first->size, "%s", fields[0]);
	first->done = 1;
}

const char *device_value(const char *key, char *buf, int size)
{
	struct first first = { buf, size, 0 };
	buf[0] = 0;
	device_each(key, take_first, &first);
	return buf;
}

uint16_t *device_wstr(const char *utf8)
{
	const unsigned char *s = (const unsigned char *)utf8;
	uint16_t *w = malloc((strlen(utf8) * 2 + 1) * sizeof(uint16_t));
	int n = 0;
	while (*s)
	{
		uint32_t c = *s++;
		int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
		if (more)
			c &= 0x3F >> more;
		while (more-- && (*s & 0xC0) == 0x80)
			c = (c << 6) | (*s++ & 0x3F);
		if (c >= 0x10000)
		{
			c -= 0x10000;
			w[n++] = (uint16_t)(0xD800 | (c >> 10));
			c = 0xDC00 | (c & 0x3FF);
		}
		w[n++] = (uint16_t)c;
	}
	w[n] = 0;
	return w;
}

const char *device_utf8(const uint16_t *wstr, char *buf, int size)
{
	int n = 0;
	for (; wstr && *wstr && n < size - 4; wstr++)
	{
		uint32_t c = *wstr;
		if (c >= 0xD800 && c < 0xDC00 && wstr[1] >= 0xDC00 && wstr[1] < 0xE000)
		{
			c = 0x10000 + ((c - 0xD800) << 10) + (wstr[1] - 0xDC00);
			wstr++;
		}
		if (c < 0x80)
			buf[n++] = (char)c;
		else if (c < 0x800)
		{
			buf[n++] = (char)(0xC0 | (c >> 6));
			buf[n++] = (char)(0x80 | (c & 0x3F));
		}
		else if (c < 0x10000)
		{
			buf[n++] = (char)(0xE0 | (c >> 12));
			buf[n++] = (char)(0x80 | ((c >> 6) & 0x3F));
			buf[n++] = (char)(0x80 | (c & 0x3F));
		}
		else
		{
			buf[n++] = (char)(0xF0 | (c >> 18));
			buf[n++] = (char)(0x80 | ((c >> 12) & 0x3F));
			buf[n++] = (char)(0x80 | ((c >> 6) & 0x3F));
			buf[n++] = (char)(0x80 | (c & 0x3F));
		}
	}
	buf[n] = 0;
	return buf;
}

void device_log(const char *format, ...)
{
	const char *path = getenv("RENVAREN_DEVICE_LOG");
	FILE *f = path ? fopen(path, "a") : NULL;
	if (!f)
		return;
	va_list args;
	va_start(args, format);
	vfprintf(f, format, args);
	va_end(args);
	fputc('\n', f);
	fclose(f);
}

void device_varstring(VARSTRUCT *vs, uint32_t *size, uint32_t *offset, const char *utf8)
{
	uint16_t *w = device_wstr(utf8);
	uint32_t bytes = 2;
	while (w[bytes / 2 - 1])
		bytes += 2;
	if (vs->dwUsedSize + bytes <= vs->dwTotalSize)
	{
		memcpy((char *)vs + vs->dwUsedSize, w, bytes);
		*size = bytes;
		*offset = vs->dwUsedSize;
		vs->dwUsedSize += bytes;
	}
	vs->dwNeededSize += bytes;
	free(w);
}
