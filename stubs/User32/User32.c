/*
 * Stand-in for the Windows system-menu functions of User32 that Util.vb calls.
 * Mono loads it as libUser32.so beside the program; X11 windows have no system menu,
 * so there is no menu to change and each call only reports that.
 */
#include <stdint.h>

intptr_t GetSystemMenu(intptr_t hWnd, int bRevert) { return hWnd; }
int GetMenuItemCount(intptr_t hMenu) { return 0; }
intptr_t GetMenuItemID(intptr_t hMenu, int nPos) { return -1; }
int EnableMenuItem(intptr_t hMenu, intptr_t hMenuItem, int nEnable) { return -1; }
int RemoveMenu(intptr_t hMenu, int nPosition, int wFlags) { return 0; }
