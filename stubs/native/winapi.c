/*
 * Stand-in for the Windows API calls of the Peldatia libraries under Mono (user32, kernel32,
 * imm32, gdi32, caret.dll/caretn.dll), mapped with <dllmap> in each assembly's .config.
 * There is no Windows desktop here: no window is ever found, IME and layered-window calls
 * succeed without effect. Atoms and hot-key registrations are kept in tables, and keybd_event
 * appends each key event ("vk scan flags") to the file named by PELDATIA_KEYLOG when it is set.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { int x, y; } POINT;

/* user32: windows */
int GetCursorPos(POINT *p) { if (p) { p->x = 0; p->y = 0; } return 1; }
void *FindWindowA(const char *cls, const char *name) { return 0; }
int ShowWindow(int hwnd, int cmd) { return 0; }
int SetActiveWindow(void *hwnd) { return 0; }
int SetForegroundWindow(int hwnd) { return 0; }
int GetForegroundWindow(void) { return 0; }
int GetClassName(int hwnd, char *buf, int max) { return 0; }
int GetClassNameA(int hwnd, char *buf, int max) { return 0; }
int GetClassNameW(int hwnd, void *buf, int max) { return 0; }
int ReleaseCapture(void) { return 1; }
int SendMessageA(int hwnd, int msg, int wparam, int lparam) { return 0; }
int SetWindowPos(int hwnd, int after, int x, int y, int cx, int cy, int flags) { return 1; }
int EnumChildWindows(void *hwnd, void *proc, void *lparam) { return 0; }

/* user32: keyboard */
unsigned char MapVirtualKeyA(int code, int type) { return 0; }
void keybd_event(unsigned char vk, unsigned char scan, int flags, int extra)
{
    const char *path = getenv("PELDATIA_KEYLOG");
    FILE *f;
    if (!path || !(f = fopen(path, "a"))) return;
    fprintf(f, "%d %d %d\n", vk, scan, flags);
    fclose(f);
}

/* kernel32: global atoms, one per distinct name (case-insensitive), numbered from 0xC000 */
#define MAX_ATOMS 256
static char *atoms[MAX_ATOMS];
int GlobalAddAtomA(const char *name)
{
    int i, free_slot = -1;
    if (!name) return 0;
    for (i = 0; i < MAX_ATOMS; i++) {
        if (atoms[i] && strcasecmp(atoms[i], name) == 0) return 0xC000 + i;
        if (!atoms[i] && free_slot < 0) free_slot = i;
    }
    if (free_slot < 0) return 0;
    atoms[free_slot] = strdup(name);
    return 0xC000 + free_slot;
}
int GlobalDeleteAtom(int atom)
{
    int i = atom - 0xC000;
    if (i >= 0 && i < MAX_ATOMS && atoms[i]) { free(atoms[i]); atoms[i] = 0; }
    return 0;
}

/* user32: hot keys, registered once per (window, id) and per key combination */
#define MAX_HOTKEYS 256
static struct { int used, hwnd, id, mods, vk; } hotkeys[MAX_HOTKEYS];
int RegisterHotKey(int hwnd, int id, int mods, int vk)
{
    int i, free_slot = -1;
    for (i = 0; i < MAX_HOTKEYS; i++) {
        if (hotkeys[i].used) {
            if ((hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) ||
                (hotkeys[i].mods == mods && hotkeys[i].vk == vk)) return 0;
        } else if (free_slot < 0) free_slot = i;
    }
    if (free_slot < 0) return 0;
    hotkeys[free_slot].used = 1; hotkeys[free_slot].hwnd = hwnd; hotkeys[free_slot].id = id;
    hotkeys[free_slot].mods = mods; hotkeys[free_slot].vk = vk;
    return 1;
}
int UnregisterHotKey(int hwnd, int id)
{
    int i;
    for (i = 0; i < MAX_HOTKEYS; i++)
        if (hotkeys[i].used && hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) { hotkeys[i].used = 0; return 1; }
    return 0;
}

/* kernel32: system */
int GetWindowsDirectoryA(char *buf, int size) { if (buf && size > 0) buf[0] = 0; return 0; }
int SetProcessWorkingSetSize(void *process, int min, int max) { return 1; }

/* caret.dll / caretn.dll: no disk serial number is read here */
int GetD(char *sn) { return 0; }

/* imm32: no input method is open */
int ImmGetContext(int hwnd) { return 0; }
int ImmGetOpenStatus(int himc) { return 0; }
int ImmGetConversionStatus(int himc, int *conv, int *sent) { if (conv) *conv = 0; if (sent) *sent = 0; return 0; }
int ImmSimulateHotKey(int hwnd, int hotkey) { return 0; }

/* user32/gdi32: device contexts and layered windows */
void *GetDC(void *hwnd) { return (void *)1; }
int ReleaseDC(void *hwnd, void *hdc) { return 1; }
void *CreateCompatibleDC(void *hdc) { return (void *)1; }
int DeleteDC(void *hdc) { return 1; }
void *SelectObject(void *hdc, void *obj) { return 0; }
int DeleteObject(void *obj) { return 1; }
int UpdateLayeredWindow(void *hwnd, void *hdcDst, POINT *dst, void *size, void *hdcSrc, POINT *src,
                        int key, void *blend, int flags) { return 1; }
