/* Stand-in for the desktop's user32.dll on Linux: the two calls that OverlayForm's Platform makes
 * there. SetWindowPos moves no window (Windows Forms places it); it succeeds and remembers whether
 * the window was made topmost (HWND_TOPMOST) or not (HWND_NOTOPMOST), and GetWindowLong with
 * GWL_EXSTYLE reports that state as WS_EX_TOPMOST. */
#include <stdint.h>

#define GWL_EXSTYLE (-20)
#define WS_EX_TOPMOST 0x00000008u
#define HWND_TOPMOST ((intptr_t)-1)
#define HWND_NOTOPMOST ((intptr_t)-2)
#define MAX_WINDOWS 256

static void *windows[MAX_WINDOWS];
static int topmost[MAX_WINDOWS];
static int count;

static int slot(void *hwnd)
{
	for (int i = 0; i < count; i++)
		if (windows[i] == hwnd)
			return i;
	if (count == MAX_WINDOWS)
		return -1;
	windows[count] = hwnd;
	topmost[count] = 0;
	return count++;
}

int SetWindowPos(void *hwnd, intptr_t insertAfter, int x, int y, int cx, int cy, unsigned flags)
{
	if (insertAfter == HWND_TOPMOST || insertAfter == HWND_NOTOPMOST)
	{
		int s = slot(hwnd);
		if (s < 0)
			return 0;
		topmost[s] = insertAfter == HWND_TOPMOST;
	}
	return 1;
}

unsigned GetWindowLong(void *hwnd, int index)
{
	if (index != GWL_EXSTYLE)
		return 0;
	int s = slot(hwnd);
	return s >= 0 && topmost[s] ? WS_EX_TOPMOST : 0;
}
