/* Stand-in for the device's phone.dll: the call log from the device file's "call=" lines, and
 * PhoneMakeCall, PhoneAddSpeedDial and PhoneShowCallLog, which are logged. */
#define _GNU_SOURCE
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "device.h"

#define CALLLOGSEEK_BEGINNING 2
#define CALLLOGSEEK_END 4
#define S_FALSE 1
#define E_INVALIDARG ((int)0x80070057)

typedef struct { uint32_t low, high; } FILETIME;

/* As Wrapper.CALLLOGENTRY lays it out. */
typedef struct
{
	uint32_t cbSize;
	FILETIME ftStartTime;
	FILETIME ftEndTime;
	int32_t iom;
	int32_t callFlags;
	int32_t cidt;
	uint16_t *pszNumber;
	uint16_t *pszName;
	uint16_t *pszNameType;
	uint16_t *pszNote;
} CALLLOGENTRY;

typedef struct
{
	uint32_t cbSize;
	uint32_t dwFlags;
	uint16_t *pszDestAddress;
	uint16_t *pszAppName;
	uint16_t *pszCalledParty;
	uint16_t *pszComment;
} PHONEMAKECALLINFO;

typedef struct { int position; } CALLLOG;

/* "YYYY-MM-DD HH:MM:SS" in UTC, as a FILETIME (100 ns since 1601-01-01). */
static FILETIME filetime(const char *utc)
{
	struct tm tm;
	memset(&tm, 0, sizeof tm);
	strptime(utc, "%Y-%m-%d %H:%M:%S", &tm);
	uint64_t t = ((uint64_t)timegm(&tm) + 11644473600ULL) * 10000000ULL;
	FILETIME ft = { (uint32_t)t, (uint32_t)(t >> 32) };
	return ft;
}

struct wanted { int index; int seen; CALLLOGENTRY *entry; };

static void fill_entry(char **fields, int count, void *arg)
{
	/* call=<start>|<end>|<missed|incoming|outgoing>|<flags>|<caller id type>|<number>|<name>|<name type>|<note> */
	struct wanted *wanted = arg;
	if (wanted->seen++ != wanted->index || count < 9)
		return;
	CALLLOGENTRY *e = wanted->entry;
	e->ftStartTime = filetime(fields[0]);
	e->ftEndTime = filetime(fields[1]);
	e->iom = !strcmp(fields[2], "incoming") ? 1 : !strcmp(fields[2], "outgoing") ? 2 : 0;
	e->callFlags = atoi(fields[3]);
	e->cidt = atoi(fields[4]);
	e->pszNumber = device_wstr(fields[5]);
	e->pszName = device_wstr(fields[6]);
	e->pszNameType = device_wstr(fields[7]);
	e->pszNote = device_wstr(fields[8]);
}

int PhoneOpenCallLog(CALLLOG **handle)
{
	*handle = calloc(1, sizeof(CALLLOG));
	return 0;
}

int PhoneCloseCallLog(CALLLOG *log)
{
	free(log);
	return 0;
}

int PhoneSeekCallLog(CALLLOG *log, int seek, uint32_t record, uint32_t *result)
{
	int count = device_each("call", NULL, NULL);
	if (seek == CALLLOGSEEK_BEGINNING)
		log->position = (int)record;
	else if (seek == CALLLOGSEEK_END)
		log->position = count - 1 - (int)record;
	else
		return E_INVALIDARG;
	*result = (uint32_t)log->position;
	return 0;
}

int PhoneGetCallLogEntry(CALLLOG *log, CALLLOGENTRY *entry)
{
	if (entry->cbSize < sizeof(CALLLOGENTRY))
		return E_INVALIDARG;
	struct wanted wanted = { log->position, 0, entry };
	if (log->position < 0 || log->position >= device_each("call", fill_entry, &wanted))
		return S_FALSE;
	log->position++;
	return 0;
}

int PhoneShowCallLog(int filter)
{
	device_log("PhoneShowCallLog filter=%d", filter);
	return 0;
}

int PhoneMakeCall(PHONEMAKECALLINFO *info)
{
	char number[256], party[256];
	device_log("PhoneMakeCall number=%s party=%s prompt=%d",
		device_utf8(info->pszDestAddress, number, sizeof number),
		device_utf8(info->pszCalledParty, party, sizeof party),
		(info->dwFlags & 2) ? 1 : 0);
	return 0;
}

int PhoneAddSpeedDial(uint32_t flags, int32_t *key, const uint16_t *name, const uint16_t *number)
{
	char n[256], t[256];
	device_log("PhoneAddSpeedDial key=%d name=%s number=%s", *key, device_utf8(name, n, sizeof n), device_utf8(number, t, sizeof t));
	return 0;
}
