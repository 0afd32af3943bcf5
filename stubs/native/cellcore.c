/* Stand-in for the device's cellcore.dll: ConnMgrEstablishConnection and ConnMgrReleaseConnection
 * (logged), and lineGetGeneralInfo, which gives the device file's identity. */
#include "device.h"

/* As Phone.CONNMGR_CONNECTIONINFO lays it out. */
typedef struct
{
	int32_t cbSize, dwParams, dwFlags, dwPriority, bExclusive, bDisabled;
	uint32_t data1;
	uint16_t data2, data3;
	uint8_t data4[8];
	void *hWnd;
	int32_t uMsg, lParam, ulMaxCost, ulMinRcvBw, ulMaxConnLatency;
} CONNMGR_CONNECTIONINFO;

int ConnMgrEstablishConnection(CONNMGR_CONNECTIONINFO *info, void **connection)
{
	const uint8_t *d = info->data4;
	device_log("ConnMgrEstablishConnection guid={%08X-%04X-%04X-%02X%02X-%02X%02X%02X%02X%02X%02X} flags=%d",
		info->data1, info->data2, info->data3, d[0], d[1], d[2], d[3], d[4], d[5], d[6], d[7], info->dwFlags);
	*connection = (void *)1;
	return 0;
}

int ConnMgrReleaseConnection(void *connection, int cache)
{
	device_log("ConnMgrReleaseConnection cache=%d", cache);
	return 0;
}

typedef struct
{
	VARSTRUCT vs;
	uint32_t dwManufacturerSize, dwManufacturerOffset;
	uint32_t dwModelSize, dwModelOffset;
	uint32_t dwRevisionSize, dwRevisionOffset;
	uint32_t dwSerialNumberSize, dwSerialNumberOffset;
	uint32_t dwSubscriberNumberSize, dwSubscriberNumberOffset;
} LINEGENERALINFO;

int lineGetGeneralInfo(void *line, LINEGENERALINFO *info)
{
	char buf[256];
	info->vs.dwNeededSize = info->vs.dwUsedSize = sizeof(LINEGENERALINFO);
	device_varstring(&info->vs, &info->dwManufacturerSize, &info->dwManufacturerOffset, device_value("manufacturer", buf, sizeof buf));
	device_varstring(&info->vs, &info->dwModelSize, &info->dwModelOffset, device_value("model", buf, sizeof buf));
	device_varstring(&info->vs, &info->dwRevisionSize, &info->dwRevisionOffset, device_value("revision", buf, sizeof buf));
	device_varstring(&info->vs, &info->dwSerialNumberSize, &info->dwSerialNumberOffset, device_value("imei", buf, sizeof buf));
	device_varstring(&info->vs, &info->dwSubscriberNumberSize, &info->dwSubscriberNumberOffset, device_value("imsi", buf, sizeof buf));
	return 0;
}
