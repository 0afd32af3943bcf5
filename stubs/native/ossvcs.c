/* Stand-in for the device's ossvcs.dll: the wireless device list (#276 GetWirelessDevices, #280
 * FreeDeviceList) from the device file's "radio=" lines, and #273 ChangeRadioState, which is
 * logged. */
#include <stdlib.h>
#include <string.h>
#include "device.h"

/* As RadioDevice.RDD lays it out. */
typedef struct RDD
{
	uint16_t *pszDeviceName;
	uint16_t *pszDisplayName;
	uint32_t dwState;
	uint32_t dwDesired;
	int32_t DeviceType;
	struct RDD *pNext;
} RDD;

static void add_radio(char **fields, int count, void *arg)
{
	/* radio=<wifi|phone|bluetooth>|<state>|<device name>|<display name> */
	if (count < 4)
		return;
	RDD **tail = arg;
	while (*tail)
		tail = &(*tail)->pNext;

	RDD *rdd = calloc(1, sizeof(RDD));
	rdd->DeviceType = !strcmp(fields[0], "wifi") ? 1 : !strcmp(fields[0], "phone") ? 2 : !strcmp(fields[0], "bluetooth") ? 3 : 0;
	rdd->dwState = rdd->dwDesired = (uint32_t)atoi(fields[1]);
	rdd->pszDeviceName = device_wstr(fields[2]);
	rdd->pszDisplayName = device_wstr(fields[3]);
	*tail = rdd;
}

int GetWirelessDevices(RDD **devices, uint32_t flags) __asm__("\"#276\"");
int GetWirelessDevices(RDD **devices, uint32_t flags)
{
	*devices = NULL;
	device_each("radio", add_radio, devices);
	return 0;
}

int ChangeRadioState(RDD *device, uint32_t state, int saveAction) __asm__("\"#273\"");
int ChangeRadioState(RDD *device, uint32_t state, int saveAction)
{
	char name[256];
	device_log("ChangeRadioState device=%s state=%u save=%d", device_utf8(device->pszDeviceName, name, sizeof name), state, saveAction);
	return 0;
}

int FreeDeviceList(RDD *root) __asm__("\"#280\"");
int FreeDeviceList(RDD *root)
{
	while (root)
	{
		RDD *next = root->pNext;
		free(root->pszDeviceName);
		free(root->pszDisplayName);
		free(root);
		root = next;
	}
	return 0;
}
