/* Stands in for coredll.dll, Windows CE's system library: the calls CALConvert makes, built
   as libcoredll.so. What acts on windows, text boxes or the clipboard is handed on to the
   managed host (CoreDllHost.vb) that RegisterHost receives. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum { H_GETFOCUS = 1, H_SENDMESSAGE, H_KEYBD, H_HASFORMAT, H_SETDATA, H_EMPTY };
typedef intptr_t (*host_fn)(int op, intptr_t a, intptr_t b);
static host_fn host;

void RegisterHost(host_fn f) { host = f; }
static intptr_t to_host(int op, intptr_t a, intptr_t b) { return host ? host(op, a, b) : 0; }

/* Writes $HOME/Documents (UTF-16, NUL-terminated) for CSIDL_PERSONAL (5). */
int SHGetSpecialFolderPath(int hwnd, uint16_t *path, int folder, int create)
{
    const char *home = getenv("HOME");
    char buf[1024];
    const unsigned char *s = (const unsigned char *)buf;
    int n = 0;
    if (folder != 5 || !path) return 0;
    snprintf(buf, sizeof buf, "%s/Documents", home ? home : "");
    while (*s && n < 253) {            /* UTF-8 to UTF-16; the caller's buffer holds 255 */
        uint32_t c = *s++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- && (*s & 0xC0) == 0x80) c = (c << 6) | (*s++ & 0x3F);
        if (c >= 0x10000) {
            c -= 0x10000;
            path[n++] = 0xD800 | (c >> 10);
            c = 0xDC00 | (c & 0x3FF);
        }
        path[n++] = (uint16_t)c;
    }
    path[n] = 0;
    return 1;
}

/* The screen here cannot turn: DISP_CHANGE_BADMODE. */
int ChangeDisplaySettingsEx(void *device, const unsigned char *devmode, void *hwnd, int flags, void *param)
{
    int fields = 0, orientation = 0;
    if (devmode) { memcpy(&fields, devmode + 72, 4); memcpy(&orientation, devmode + 188, 4); }
    printf("ChangeDisplaySettingsEx: fields 0x%x orientation %d -> DISP_CHANGE_BADMODE\n", fields, orientation);
    fflush(stdout);
    return -2;
}

void *FindWindow(const char *cls, const char *title) { return 0; }
int SetForegroundWindow(void *hwnd) { return 0; }

/* The phone's help viewer, mail and browser are not here: say what was asked, start nothing. */
int CreateProcess(const char *image, const char *cmd, void *pa, void *ta, int inherit, int flags,
                  void *env, void *dir, void *si, void *pi)
{
    printf("CreateProcess: %s %s\n", image ? image : "", cmd ? cmd : "");
    fflush(stdout);
    return 0;
}

intptr_t GetFocus(void) { return to_host(H_GETFOCUS, 0, 0); }
intptr_t SendMessage(intptr_t hwnd, int msg, int wparam, int lparam)
{
    return to_host(H_SENDMESSAGE, hwnd, msg);
}
void keybd_event(unsigned char vk, unsigned char scan, int flags, int extra)
{
    to_host(H_KEYBD, vk, flags);
}

int OpenClipboard(void *owner) { return 1; }
int CloseClipboard(void) { return 1; }
int EmptyClipboard(void) { to_host(H_EMPTY, 0, 0); return 1; }
int IsClipboardFormatAvailable(int format) { return (int)to_host(H_HASFORMAT, format, 0); }
/* The clipboard takes the memory it is given: the host copies the text out, so it is freed here. */
intptr_t SetClipboardData(int format, void *mem)
{
    intptr_t taken = to_host(H_SETDATA, format, (intptr_t)mem);
    if (taken) free(mem);
    return taken;
}

void *LocalAlloc(int flags, int bytes) { return bytes > 0 ? calloc(1, (size_t)bytes) : 0; }
void *LocalFree(void *mem) { free(mem); return 0; }
