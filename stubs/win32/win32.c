/*
 * Stand-in for the Windows system DLLs (user32, shell32, kernel32, gdi32, dwmapi) that the player calls
 * through P/Invoke. Linux has no window manager calls of that kind, so each entry point here does
 * the plainest thing that lets its caller go on: window messages are not delivered (0), nothing is
 * docked, flashed or shut down (a shutdown asked for is written to the standard output), no shell icon is found, native libraries are loaded with dlopen,
 * an encoder handle's process is this one, a file located in the file manager has its folder opened with xdg-open,
 * the special folders are the user's XDG folders, and a file the shell is to delete is deleted (no recycle bin). Mono maps the DLL names to this library
 * through MusicBee.dll.config (see win32.targets), built with gcc beside the player.
 * Paths go back to the player in its own form, with "\" as the separator.
 */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <wchar.h>

typedef void *HANDLE;
typedef int32_t BOOL;
typedef uint16_t WCHAR;

/* ---- user32: window messages and windows ---- */
intptr_t SendMessageW(HANDLE hWnd, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
intptr_t SendMessageA(HANDLE hWnd, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
intptr_t SendMessage(HANDLE hWnd, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
BOOL PostMessageW(HANDLE hWnd, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
int ScrollWindowEx(HANDLE hWnd, int dx, int dy, void *scroll, void *clip, HANDLE rgn, void *update, int flags) { return 0; }
BOOL SetWindowPos(HANDLE hWnd, HANDLE after, int x, int y, int cx, int cy, int flags) { return 1; }
BOOL SetForegroundWindow(HANDLE hWnd) { return 1; }
HANDLE GetForegroundWindow(void) { return NULL; }
HANDLE FindWindowExW(HANDLE parent, HANDLE after, const WCHAR *className, const WCHAR *title) { return NULL; }
BOOL IsChild(HANDLE parent, HANDLE hWnd) { return 0; }
HANDLE GetFocus(void) { return NULL; }
short GetAsyncKeyState(int key) { return 0; }
BOOL GetKeyboardState(uint8_t *state) { return 0; }
int ToAscii(int key, int scan, const uint8_t *state, uint16_t *ch, int flags) { return 0; }
BOOL FlashWindowEx(void *info) { return 0; }
uint32_t GetClipboardSequenceNumber(void) { return 0; }
BOOL ChangeWindowMessageFilter(uint32_t msg, uint32_t flags) { return 1; }
BOOL ExitWindowsEx(int flags, int reason) { printf("win32: ExitWindowsEx flags 0x%X reason 0x%X\n", flags, reason); fflush(stdout); return 0; }
HANDLE GetWindowDC(HANDLE hWnd) { return NULL; }
int ReleaseDC(HANDLE hWnd, HANDLE hdc) { return 1; }
BOOL DestroyIcon(HANDLE icon) { return 1; }
/* No window classes or windows exist here: a class gets an atom, a window none (NULL). */
uint16_t RegisterClassW(void *wndClass) { return 1; }
HANDLE CreateWindowExW(uint32_t exStyle, const WCHAR *className, const WCHAR *title, uint32_t style, int x, int y, int cx, int cy, HANDLE parent, HANDLE menu, HANDLE instance, void *param) { return NULL; }
intptr_t DefWindowProcW(HANDLE hWnd, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
BOOL DestroyWindow(HANDLE hWnd) { return 1; }
int PrivateExtractIconsW(const WCHAR *file, int index, int cx, int cy, HANDLE *icons, int *ids, int count, int flags) { return 0; }

/* Registered messages get distinct numbers from 0xC000 on, the same number for the same name. */
static WCHAR *registered[256];
static int registeredCount;
int RegisterWindowMessageW(const WCHAR *name)
{
    size_t length = 0;
    while (name && name[length]) length++;
    for (int i = 0; i < registeredCount; i++)
        if (memcmp(registered[i], name, (length + 1) * sizeof(WCHAR)) == 0) return 0xC000 + i;
    if (registeredCount == 256) return 0;
    registered[registeredCount] = malloc((length + 1) * sizeof(WCHAR));
    memcpy(registered[registeredCount], name, (length + 1) * sizeof(WCHAR));
    return 0xC000 + registeredCount++;
}

/* Scroll bars: none are drawn, but each window's bar keeps the range, page and position it is
   given, with the position held inside the range as Windows does. */
typedef struct { int cbSize, fMask, nMin, nMax, nPage, nPos, nTrackPos; } SCROLLINFO;
static struct { HANDLE hWnd; int bar; SCROLLINFO info; } scrollBars[256];
static SCROLLINFO *ScrollBarOf(HANDLE hWnd, int bar)
{
    for (int i = 0; i < 256; i++)
        if (scrollBars[i].hWnd == hWnd && scrollBars[i].bar == bar) return &scrollBars[i].info;
    for (int i = 0; i < 256; i++)
        if (scrollBars[i].hWnd == NULL) { scrollBars[i].hWnd = hWnd; scrollBars[i].bar = bar; return &scrollBars[i].info; }
    memset(scrollBars, 0, sizeof scrollBars);
    scrollBars[0].hWnd = hWnd; scrollBars[0].bar = bar;
    return &scrollBars[0].info;
}
static void ClampScrollPos(SCROLLINFO *bar)
{
    int last = bar->nMax - (bar->nPage > 0 ? bar->nPage - 1 : 0);
    if (bar->nPos > last) bar->nPos = last;
    if (bar->nPos < bar->nMin) bar->nPos = bar->nMin;
    bar->nTrackPos = bar->nPos;
}
int SetScrollInfo(HANDLE hWnd, int bar, const SCROLLINFO *info, BOOL redraw)
{
    SCROLLINFO *current = ScrollBarOf(hWnd, bar);
    if (info->fMask & 0x1) { current->nMin = info->nMin; current->nMax = info->nMax; } /* SIF_RANGE */
    if (info->fMask & 0x2) current->nPage = info->nPage;                              /* SIF_PAGE */
    if (info->fMask & 0x4) current->nPos = info->nPos;                                /* SIF_POS */
    ClampScrollPos(current);
    return current->nPos;
}
BOOL GetScrollInfo(HANDLE hWnd, int bar, SCROLLINFO *info)
{
    SCROLLINFO *current = ScrollBarOf(hWnd, bar);
    if (info->fMask & 0x1) { info->nMin = current->nMin; info->nMax = current->nMax; }
    if (info->fMask & 0x2) info->nPage = current->nPage;
    if (info->fMask & 0x4) info->nPos = current->nPos;
    if (info->fMask & 0x10) info->nTrackPos = current->nTrackPos;                     /* SIF_TRACKPOS */
    return 1;
}
int GetScrollPos(HANDLE hWnd, int bar) { return ScrollBarOf(hWnd, bar)->nPos; }
int SetScrollPos(HANDLE hWnd, int bar, int pos, BOOL redraw)
{
    SCROLLINFO *current = ScrollBarOf(hWnd, bar);
    int previous = current->nPos;
    current->nPos = pos;
    ClampScrollPos(current);
    return previous;
}
BOOL ShowScrollBar(HANDLE hWnd, int bar, BOOL show) { return 1; }
HANDLE GetActiveWindow(void) { return NULL; }
HANDLE FindWindowEx(HANDLE parent, HANDLE after, const WCHAR *className, const WCHAR *title) { return NULL; }

/* ---- user32: the time of the last input (GetLastInputInfo), on the clock of GetTickCount ----
   It is the X server's idle time (its MIT-SCREEN-SAVER extension, through libXss where that is
   installed); without it no input is seen here, and the last input is when the player started. */
typedef struct { uint32_t cbSize, dwTime; } LASTINPUTINFO;
typedef struct { unsigned long window; int state, kind; unsigned long tilOrSince, idle, eventMask; } XScreenSaverInfo;
static uint32_t TickCount(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return (uint32_t)(t.tv_sec * 1000 + t.tv_nsec / 1000000); }
static uint32_t startTick;
__attribute__((constructor)) static void RememberStartTick(void) { startTick = TickCount(); }
BOOL GetLastInputInfo(LASTINPUTINFO *info)
{
    static void *display, *x11, *xss;
    static XScreenSaverInfo saver;
    if (!x11 && (x11 = dlopen("libX11.so.6", RTLD_NOW)) && (xss = dlopen("libXss.so.1", RTLD_NOW)))
        display = ((void *(*)(const char *))dlsym(x11, "XOpenDisplay"))(NULL);
    info->dwTime = startTick;
    if (display && ((int (*)(void *, unsigned long, XScreenSaverInfo *))dlsym(xss, "XScreenSaverQueryInfo"))(display, ((unsigned long (*)(void *))dlsym(x11, "XDefaultRootWindow"))(display), &saver))
        info->dwTime = TickCount() - (uint32_t)saver.idle;
    return 1;
}

/* ---- gdi32: clip regions have no effect here ---- */
static int regionCounter;
HANDLE CreateRectRgn(int left, int top, int right, int bottom) { return (HANDLE)(intptr_t)(0x1000 + (++regionCounter & 0xFFFF)); }
int SelectClipRgn(HANDLE hdc, HANDLE rgn) { return 1; /* NULLREGION */ }
BOOL DeleteObject(HANDLE obj) { return 1; }

/* ---- kernel32 ---- */
uint32_t SetThreadExecutionState(uint32_t flags) { return 0x80000000u; }
/* The audio engine's stand-in encodes inside this process (no encoder program is started), so
   the process behind an encoder handle is this one. */
int GetProcessId(HANDLE process) { return getpid(); }

static char *Utf16ToUtf8(const WCHAR *text)
{
    size_t length = 0;
    while (text && text[length]) length++;
    char *result = malloc(length * 3 + 1), *out = result;
    for (size_t i = 0; i < length; i++) {
        uint32_t c = text[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < length) c = 0x10000 + ((c - 0xD800) << 10) + (text[++i] - 0xDC00);
        if (c < 0x80) *out++ = (char)c;
        else if (c < 0x800) { *out++ = 0xC0 | (c >> 6); *out++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *out++ = 0xE0 | (c >> 12); *out++ = 0x80 | ((c >> 6) & 0x3F); *out++ = 0x80 | (c & 0x3F); }
        else { *out++ = 0xF0 | (c >> 18); *out++ = 0x80 | ((c >> 12) & 0x3F); *out++ = 0x80 | ((c >> 6) & 0x3F); *out++ = 0x80 | (c & 0x3F); }
    }
    *out = 0;
    for (char *p = result; *p; p++) if (*p == '\\') *p = '/';
    return result;
}

HANDLE LoadLibraryW(const WCHAR *fileName)
{
    char *path = Utf16ToUtf8(fileName);
    HANDLE module = dlopen(path, RTLD_NOW | RTLD_LOCAL);
    free(path);
    return module;
}
void *GetProcAddress(HANDLE module, const char *name) { return module ? dlsym(module, name) : NULL; }
BOOL FreeLibrary(HANDLE module) { return module && dlclose(module) == 0; }

/* ---- shell32 ---- */
intptr_t SHAppBarMessage(int message, void *data) { return 0; }
intptr_t SHGetFileInfoW(const WCHAR *path, int attributes, void *info, int size, int flags) { return 0; }
int SHQueryUserNotificationState(int *state) { *state = 5; /* QUNS_ACCEPTS_NOTIFICATIONS */ return 0; }
BOOL IsUserAnAdmin(void) { return geteuid() == 0; }
/* The shell's folder browser (SHBrowseForFolder) has no stand-in: its root folder is not found,
   so the player's folder browser shows Windows Forms' own folder dialog. */
int SHGetSpecialFolderLocation(HANDLE owner, int folder, void **idList) { *idList = NULL; return 0x80004005; /* E_FAIL */ }

/* Locate in the file manager: an item id list is the item's system path; opening it with no
   items named opens the folder that holds it with the desktop's opener, xdg-open. */
#include <sys/wait.h>
void *ILCreateFromPath(const WCHAR *path) { return Utf16ToUtf8(path); }
void ILFree(void *idList) { free(idList); }
int SHOpenFolderAndSelectItems(const char *idList, uint32_t count, void **items, uint32_t flags)
{
    if (!idList) return 0x80070057; /* E_INVALIDARG */
    char *folder = strdup(idList), *slash = strrchr(folder, '/');
    if (slash) *(slash == folder ? slash + 1 : slash) = 0;
    pid_t child = fork();
    if (child == 0) {
        if (fork() == 0) { execlp("xdg-open", "xdg-open", folder, (char *)NULL); _exit(127); }
        _exit(0);
    }
    if (child > 0) waitpid(child, NULL, 0);
    free(folder);
    return child > 0 ? 0 : 0x80004005; /* S_OK, E_FAIL */
}

/* The shell's file delete (FO_DELETE, the only operation the player asks for): there is no
   recycle bin here, so each file of the list (each path ended by a null, the list by two) is deleted. */
#pragma pack(push, 1)
typedef struct { HANDLE hWnd; int32_t wFunc; const WCHAR *pFrom; } SHFILEOPSTRUCTW;
#pragma pack(pop)
int SHFileOperation(SHFILEOPSTRUCTW *op)
{
    if (op->wFunc != 3) return 0x78; /* DE_ACCESSDENIEDSRC */
    for (const WCHAR *name = op->pFrom; name && *name; name++) {
        char *path = Utf16ToUtf8(name);
        int failed = remove(path);
        free(path);
        if (failed) return 0x78;
        while (*name) name++;
    }
    return 0;
}

/* CSIDL numbers to the XDG folders of the user. */
static void FolderOf(int csidl, char *path, size_t size)
{
    const char *home = getenv("HOME");
    const char *config = getenv("XDG_CONFIG_HOME");
    const char *data = getenv("XDG_DATA_HOME");
    const char *cache = getenv("XDG_CACHE_HOME");
    if (!home) home = "/tmp";
    switch (csidl & 0xFF) {
        case 0x05: snprintf(path, size, "%s/Documents", home); break;   /* PERSONAL */
        case 0x0D: snprintf(path, size, "%s/Music", home); break;       /* MYMUSIC */
        case 0x0E: snprintf(path, size, "%s/Videos", home); break;      /* MYVIDEO */
        case 0x27: snprintf(path, size, "%s/Pictures", home); break;    /* MYPICTURES */
        case 0x00: case 0x10: snprintf(path, size, "%s/Desktop", home); break; /* DESKTOP */
        case 0x1A: if (config) snprintf(path, size, "%s", config); else snprintf(path, size, "%s/.config", home); break; /* APPDATA */
        case 0x1C: if (data) snprintf(path, size, "%s", data); else snprintf(path, size, "%s/.local/share", home); break; /* LOCAL_APPDATA */
        case 0x20: if (cache) snprintf(path, size, "%s", cache); else snprintf(path, size, "%s/.cache", home); break; /* INTERNET_CACHE */
        case 0x23: snprintf(path, size, "/usr/share"); break;           /* COMMON_APPDATA */
        case 0x14: snprintf(path, size, "/usr/share/fonts"); break;     /* FONTS */
        case 0x26: case 0x2A: snprintf(path, size, "/usr/lib"); break;  /* PROGRAM_FILES */
        case 0x24: case 0x25: snprintf(path, size, "/"); break;         /* WINDOWS, SYSTEM */
        default: snprintf(path, size, "%s", home); break;               /* PROFILE and the rest */
    }
    for (char *p = path; *p; p++) if (*p == '/') *p = '\\';
}

int SHGetFolderPath(HANDLE owner, int csidl, HANDLE token, int flags, char *path) { FolderOf(csidl, path, 260); return 0; }
int SHGetFolderPathA(HANDLE owner, int csidl, HANDLE token, int flags, char *path) { FolderOf(csidl, path, 260); return 0; }
int SHGetFolderPathW(HANDLE owner, int csidl, HANDLE token, int flags, WCHAR *path)
{
    char folder[260];
    FolderOf(csidl, folder, sizeof folder);
    size_t i = 0;
    for (; folder[i] && i < 259; i++) path[i] = (unsigned char)folder[i];
    path[i] = 0;
    return 0;
}

/* ---- dwmapi: no desktop composition here ---- */
int DwmIsCompositionEnabled(BOOL *enabled) { if (enabled) *enabled = 0; return 0; }
void DwmGetColorizationColor(int *color, BOOL *opaqueBlend) { if (color) *color = 0; if (opaqueBlend) *opaqueBlend = 1; }
