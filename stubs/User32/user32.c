/* Stand-in for the Windows user32 functions that 025's ExtendedDateTimePicker and 023's frmMessage
 * call through P/Invoke ("User32.dll"). Linux has no user32 and Mono's windows and icons are not
 * user32 ones, so these do nothing and report that nothing was done: no window was shown, moved or
 * restyled, there is no native month calendar (the picker then uses Mono's own drop-down
 * calendar), and no user32 icon was destroyed.
 * Built by 025's project file into libUser32.so, which Mono finds for "User32.dll". */
#include <stdint.h>

int ShowWindow(intptr_t hWnd, short cmdShow) { return 0; }
int GetWindowLong(intptr_t hWnd, int index) { return 0; }
int SetWindowLong(intptr_t hWnd, int index, int value) { return 0; }
intptr_t SendMessage(intptr_t hWnd, int msg, int wParam, intptr_t lParam) { return 0; }
int MoveWindow(intptr_t hWnd, int x, int y, int width, int height, int repaint) { return 0; }
int DestroyIcon(intptr_t hIcon) { return 0; }
