/* Stand-in for the device's coredll.dll: FileTimeToLocalFileTime (by this machine's time zone),
 * keybd_event (logged), and the TAPI line calls that PhoneInfo makes, serving one line, the
 * cellular line, whose address is the device file's "number=". */
#include <string.h>
#include <time.h>
#include "device.h"

typedef struct { uint32_t low, high; } FILETIME;

int FileTimeToLocalFileTime(const FILETIME *fileTime, FILETIME *localFileTime)
{
	uint64_t t = ((uint64_t)fileTime->high << 32) | fileTime->low;
	time_t seconds = (time_t)(t / 10000000ULL) - 11644473600LL;
	struct tm tm;
	localtime_r(&seconds, &tm);
	t += (int64_t)tm.tm_gmtoff * 10000000LL;
	localFileTime->low = (uint32_t)t;
	localFileTime->high = (uint32_t)(t >> 32);
	return 1;
}

void keybd_event(uint8_t vk, uint8_t scan, uint32_t flags, uint32_t extraInfo)
{
	device_log("keybd_event vk=%u %s", vk, (flags & 2) ? "up" : "down");
}

int lineInitializeEx(void **lineApp, void *instance, void *callback, const uint16_t *appName, uint32_t *numDevs, uint32_t *apiVersion, void *params)
{
	*lineApp = (void *)1;
	*numDevs = 1;
	return 0;
}

int lineNegotiateAPIVersion(void *lineApp, uint32_t deviceID, uint32_t lowVersion, uint32_t highVersion, uint32_t *apiVersion, void *extensionID)
{
	*apiVersion = highVersion;
	return 0;
}

/* LINEDEVCAPS up to its line name. */
typedef struct
{
	VARSTRUCT vs;
	uint32_t dwProviderInfoSize, dwProviderInfoOffset, dwSwitchInfoSize, dwSwitchInfoOffset;
	uint32_t dwPermanentLineID, dwLineNameSize, dwLineNameOffset;
} LINEDEVCAPS;

int lineGetDevCaps(void *lineApp, uint32_t deviceID, uint32_t apiVersion, uint32_t extVersion, LINEDEVCAPS *caps)
{
	caps->vs.dwNeededSize = caps->vs.dwUsedSize = sizeof(LINEDEVCAPS);
	device_varstring(&caps->vs, &caps->dwLineNameSize, &caps->dwLineNameOffset, "Cellular Line");
	return 0;
}

int lineOpen(void *lineApp, uint32_t deviceID, void **line, uint32_t apiVersion, uint32_t extVersion, void *callbackInstance, uint32_t privileges, uint32_t mediaModes, void *callParams)
{
	*line = (void *)1;
	return 0;
}

/* LINEADDRESSCAPS up to its address. */
typedef struct
{
	VARSTRUCT vs;
	uint32_t dwLineDeviceID, dwAddressSize, dwAddressOffset;
} LINEADDRESSCAPS;

int lineGetAddressCaps(void *lineApp, uint32_t deviceID, uint32_t addressID, uint32_t apiVersion, uint32_t extVersion, LINEADDRESSCAPS *caps)
{
	char number[256];
	caps->vs.dwNeededSize = caps->vs.dwUsedSize = sizeof(LINEADDRESSCAPS);
	caps->dwLineDeviceID = deviceID;
	device_varstring(&caps->vs, &caps->dwAddressSize, &caps->dwAddressOffset, device_value("number", number, sizeof number));
	return 0;
}

int lineClose(void *line)
{
	return 0;
}

int lineShutdown(void *lineApp)
{
	return 0;
}

int lineNegotiateExtVersion(void *lineApp, uint32_t deviceID, uint32_t apiVersion, uint32_t lowVersion, uint32_t highVersion, uint32_t *extVersion)
{
	*extVersion = highVersion;
	return 0;
}
