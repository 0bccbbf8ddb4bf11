/*
 * Stand-in for Windows CE's coredll.dll and aygshell.dll (the host system). Built as
 * libcoredll.so; DalbeBex.exe.config maps every spelling of both names to it.
 * Only the entry points the VB code calls, each matched to its declaration as Mono marshals
 * it on 64-bit Linux (VB Integer = int32_t, Long = int64_t, IntPtr = pointer, Boolean return =
 * 4-byte BOOL, strings of a Declare or a DllImport with no CharSet = Ansi = UTF-8 char*):
 *   Module1.vb            QueryPerformanceCounter/Frequency(ByRef Long), FindWindow(String, String)
 *   VGA/Scale.vb          GetDC, ReleaseDC, GetDeviceCaps (Integer handles)
 *   Util/Memory/Memory.vb GlobalMemoryStatus(ByRef MEMORYSTATUS: 8 x UInteger)
 *   Util/Clipboard.vb     OpenClipboard, EmptyClipboard, SetClipboardData, GetClipboardData,
 *                         CloseClipboard, IsClipboardFormatAvailable, LocalAlloc
 *   Util/SIP/SIP.vb       SipShowIM, SipStatus, SipGetInfo, SipSetInfo, SHFullScreen (aygshell),
 *                         GetCapture, SetForegroundWindow
 *   Util/Power.vb         SystemIdleTimerReset, GetSystemPowerStatusEx(ByRef SYSTEM_POWER_STATUS)
 *   Util/Process/Process.vb ShellExecuteEx(SHELLEXECUTEEXclass), LocalAlloc, LocalFree
 *   Util/Util.vb          GetDiskFreeSpaceEx(String, ByRef Long x 3)
 * Each does what this machine can (a monotonic clock, /proc/meminfo, statvfs, an in-process
 * clipboard, xdg-open, the X display's idle timer) or nothing where the thing is CE-only (input
 * panel).
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <time.h>
#include <unistd.h>
#include <pthread.h>
#include <spawn.h>
#include <sys/mman.h>
#include <sys/statvfs.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <errno.h>
#include <dlfcn.h>

#define EXPORT __attribute__((visibility("default")))
typedef int32_t BOOL;
extern char **environ;

/* ---- clock: nanoseconds of CLOCK_MONOTONIC ---- */
EXPORT BOOL QueryPerformanceCounter(int64_t *count)
{
    struct timespec ts;
    if (!count || clock_gettime(CLOCK_MONOTONIC, &ts) != 0) return 0;
    *count = (int64_t)ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}

EXPORT BOOL QueryPerformanceFrequency(int64_t *freq)
{
    if (!freq) return 0;
    *freq = 1000000000LL;
    return 1;
}

/* ---- screen: one fake screen DC of a 96-dpi QVGA device (DALBEBEX_DPI=192 for VGA) ---- */
#define FAKE_SCREEN_DC 1
EXPORT int32_t GetDC(int32_t hWnd) { (void)hWnd; return FAKE_SCREEN_DC; }
EXPORT int32_t ReleaseDC(int32_t hWnd, int32_t hDC) { (void)hWnd; return hDC == FAKE_SCREEN_DC; }

EXPORT int32_t GetDeviceCaps(int32_t hdc, int32_t index)
{
    const char *env = getenv("DALBEBEX_DPI");
    int32_t dpi = env && atoi(env) > 0 ? atoi(env) : 96;
    (void)hdc;
    switch (index) {
    case 88: case 90: return dpi;           /* LOGPIXELSX, LOGPIXELSY */
    case 8:  return 240 * dpi / 96;         /* HORZRES */
    case 10: return 320 * dpi / 96;         /* VERTRES */
    default: return 0;
    }
}

/* ---- memory: MEMORYSTATUS as Memory.vb declares it (8 x 32-bit, 32 bytes) ---- */
typedef struct {
    uint32_t dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys;
    uint32_t dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

static uint32_t clamp32(uint64_t v) { return v > 0xFFFFFFFFULL ? 0xFFFFFFFFU : (uint32_t)v; }

EXPORT void GlobalMemoryStatus(MEMORYSTATUS *ms)
{
    unsigned long long total = 0, avail = 0, freemem = 0, swapt = 0, swapf = 0, v;
    char key[64], line[256];
    FILE *f;
    if (!ms) return;
    if ((f = fopen("/proc/meminfo", "r")) != NULL) {
        while (fgets(line, sizeof line, f)) {
            if (sscanf(line, "%63[^:]: %llu", key, &v) != 2) continue;
            v *= 1024;                      /* the file counts kB */
            if (!strcmp(key, "MemTotal")) total = v;
            else if (!strcmp(key, "MemAvailable")) avail = v;
            else if (!strcmp(key, "MemFree")) freemem = v;
            else if (!strcmp(key, "SwapTotal")) swapt = v;
            else if (!strcmp(key, "SwapFree")) swapf = v;
        }
        fclose(f);
    }
    if (!avail) avail = freemem;
    memset(ms, 0, sizeof *ms);
    ms->dwLength = sizeof *ms;
    ms->dwMemoryLoad = total ? (uint32_t)((total - avail) * 100 / total) : 0;
    ms->dwTotalPhys = clamp32(total);
    ms->dwAvailPhys = clamp32(avail);
    ms->dwTotalPageFile = clamp32(swapt);
    ms->dwAvailPageFile = clamp32(swapf);
    ms->dwTotalVirtual = clamp32(total + swapt);
    ms->dwAvailVirtual = clamp32(avail + swapf);
}

/* ---- LocalAlloc/LocalFree ----
 * Clipboard.vb tests the block with pData.ToInt32() > 0, so blocks come from the low 2 GB
 * (MAP_32BIT) where that holds; a header keeps the mapping length for LocalFree. */
#define LMEM_ZEROINIT 0x40
#define LHDR 16

EXPORT void *LocalAlloc(int32_t uFlags, int32_t uBytes)
{
    size_t len;
    unsigned char *base = NULL;
    (void)uFlags;                           /* mmap and calloc both zero the block */
    if (uBytes < 0) return NULL;
    len = (size_t)uBytes + LHDR;
#ifdef MAP_32BIT
    base = mmap(NULL, len, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (base == MAP_FAILED) base = NULL;
    else *(size_t *)base = len;
#endif
    if (!base) {
        base = calloc(1, len);
        if (!base) return NULL;
        *(size_t *)base = 0;                /* 0 = from calloc */
    }
    return base + LHDR;
}

EXPORT void *LocalFree(void *hMem)
{
    unsigned char *base;
    size_t len;
    if (!hMem) return NULL;
    base = (unsigned char *)hMem - LHDR;
    len = *(size_t *)base;
    if (len) munmap(base, len); else free(base);
    return NULL;                            /* NULL = success */
}

/* ---- clipboard: in-process, one block per format, owned once set ---- */
#define CLIP_FORMATS 32
static pthread_mutex_t clip_lock = PTHREAD_MUTEX_INITIALIZER;
static void *clip_data[CLIP_FORMATS];

EXPORT BOOL OpenClipboard(void *hWnd) { (void)hWnd; return 1; }
EXPORT BOOL CloseClipboard(void) { return 1; }

EXPORT BOOL EmptyClipboard(void)
{
    int i;
    pthread_mutex_lock(&clip_lock);
    for (i = 0; i < CLIP_FORMATS; i++) {
        LocalFree(clip_data[i]);
        clip_data[i] = NULL;
    }
    pthread_mutex_unlock(&clip_lock);
    return 1;
}

EXPORT void *SetClipboardData(int32_t uFormat, void *hMem)
{
    if (uFormat < 0 || uFormat >= CLIP_FORMATS) return NULL;
    pthread_mutex_lock(&clip_lock);
    if (clip_data[uFormat] != hMem) LocalFree(clip_data[uFormat]);
    clip_data[uFormat] = hMem;
    pthread_mutex_unlock(&clip_lock);
    return hMem;
}

EXPORT void *GetClipboardData(int32_t uFormat)
{
    void *p;
    if (uFormat < 0 || uFormat >= CLIP_FORMATS) return NULL;
    pthread_mutex_lock(&clip_lock);
    p = clip_data[uFormat];
    pthread_mutex_unlock(&clip_lock);
    return p;
}

EXPORT BOOL IsClipboardFormatAvailable(int32_t uFormat)
{
    return GetClipboardData(uFormat) != NULL;
}

/* ---- input panel, full screen, windows: CE-only, nothing to do ---- */
EXPORT BOOL SipShowIM(int32_t dwFlag) { (void)dwFlag; return 1; }
EXPORT int32_t SipStatus(void) { return 0; }                  /* SIP_STATUS_UNAVAILABLE */
EXPORT BOOL SipGetInfo(void *pSipInfo) { (void)pSipInfo; return 0; }
EXPORT BOOL SipSetInfo(void *pSipInfo) { (void)pSipInfo; return 0; }
EXPORT BOOL SHFullScreen(void *hwnd, int32_t dwState) { (void)hwnd; (void)dwState; return 1; }
EXPORT void *GetCapture(void) { return NULL; }
EXPORT BOOL SetForegroundWindow(void *hWnd) { return hWnd != NULL; }
EXPORT void *FindWindow(const char *lpClass, const char *lpTitle) { (void)lpClass; (void)lpTitle; return NULL; }

/* ---- power: always on AC, battery full ---- */
typedef struct {                            /* Power.vb SYSTEM_POWER_STATUS, 24 bytes */
    uint8_t ACLineStatus, BatteryFlag, BatteryPercent, Reserved1;
    int32_t BatteryLifeTime, BatteryFullTime;
    uint8_t Reserved2, BackupBatteryFlag, BackupBatteryPercent, Reserved3;
    int32_t BackupBatteryLifeTime, BackupBatteryFullTime;
} SYSTEM_POWER_STATUS;

/* The idle timer of a desktop is the X display's screen-saver timer: XResetScreenSaver restarts
 * it (the idle time the X server reports goes back to 0). libX11 is loaded when first needed, on
 * the display of $DISPLAY; with no display there is no idle timer and this does nothing. */
static pthread_mutex_t idle_lock = PTHREAD_MUTEX_INITIALIZER;
static void *idle_display;
static int (*idle_reset)(void *), (*idle_flush)(void *);

EXPORT void SystemIdleTimerReset(void)
{
    pthread_mutex_lock(&idle_lock);
    if (!idle_display) {
        void *x11 = dlopen("libX11.so.6", RTLD_NOW);
        void *(*open_display)(const char *) = x11 ? (void *(*)(const char *))dlsym(x11, "XOpenDisplay") : NULL;
        idle_reset = x11 ? (int (*)(void *))dlsym(x11, "XResetScreenSaver") : NULL;
        idle_flush = x11 ? (int (*)(void *))dlsym(x11, "XFlush") : NULL;
        if (open_display && idle_reset && idle_flush) idle_display = open_display(NULL);
    }
    if (idle_display) {
        idle_reset(idle_display);
        idle_flush(idle_display);
    }
    pthread_mutex_unlock(&idle_lock);
}

EXPORT BOOL GetSystemPowerStatusEx(SYSTEM_POWER_STATUS *s)
{
    if (!s) return 0;
    memset(s, 0, sizeof *s);
    s->ACLineStatus = 1;                    /* AC online */
    s->BatteryFlag = 1;                     /* high */
    s->BatteryPercent = 100;
    s->BatteryLifeTime = s->BatteryFullTime = -1;           /* unknown */
    s->BackupBatteryFlag = 1;
    s->BackupBatteryPercent = 100;
    s->BackupBatteryLifeTime = s->BackupBatteryFullTime = -1;
    return 1;
}

/* ---- ShellExecuteEx: hand the file to xdg-open ----
 * Process.vb's SHELLEXECUTEEXclass, marshalled field by field with IntPtr at pointer size
 * (its cbSize of 60 is the 32-bit size and is not read). lpFile is a UTF-16 path. */
typedef struct {
    uint32_t cbSize, fMask;
    void *hwnd, *lpVerb, *lpFile, *lpParameters, *lpDirectory;
    int32_t nShow;
    void *hInstApp, *lpIDList, *lpClass, *hkeyClass;
    uint32_t dwHotKey;
    void *hIcon, *hProcess;
} SHELLEXECUTEINFO;

/* UTF-16 (NUL-terminated) to a malloc'd UTF-8 string. */
static char *utf16_to_utf8(const uint16_t *w)
{
    size_t n = 0, i, o = 0;
    char *s;
    while (w[n]) n++;
    s = malloc(n * 3 + 1);
    if (!s) return NULL;
    for (i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) s[o++] = (char)c;
        else if (c < 0x800) { s[o++] = (char)(0xC0 | c >> 6); s[o++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { s[o++] = (char)(0xE0 | c >> 12); s[o++] = (char)(0x80 | ((c >> 6) & 0x3F)); s[o++] = (char)(0x80 | (c & 0x3F)); }
        else { s[o++] = (char)(0xF0 | c >> 18); s[o++] = (char)(0x80 | ((c >> 12) & 0x3F)); s[o++] = (char)(0x80 | ((c >> 6) & 0x3F)); s[o++] = (char)(0x80 | (c & 0x3F)); }
    }
    s[o] = 0;
    return s;
}

/* The program joins paths with '\': when the path as given does not exist, try '/'. */
static void unixify_if_missing(char *path)
{
    struct stat st;
    char *p;
    if (stat(path, &st) == 0) return;
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
}

static int in_path(const char *prog)
{
    const char *path = getenv("PATH");
    char buf[4096];
    if (!path) path = "/usr/local/bin:/usr/bin:/bin";
    while (*path) {
        size_t n = strcspn(path, ":");
        if (n > 0 && n + strlen(prog) + 2 < sizeof buf) {
            memcpy(buf, path, n);
            buf[n] = '/';
            strcpy(buf + n + 1, prog);
            if (access(buf, X_OK) == 0) return 1;
        }
        path += n;
        if (*path == ':') path++;
    }
    return 0;
}

EXPORT BOOL ShellExecuteEx(SHELLEXECUTEINFO *info)
{
    char *file;
    struct stat st;
    pid_t pid;
    int status, ok = 0;
    /* sh backgrounds xdg-open and exits at once, so nothing is left for this process to reap */
    char *argv[] = { "/bin/sh", "-c", "xdg-open \"$1\" >/dev/null 2>&1 </dev/null &", "sh", NULL, NULL };
    if (!info || !info->lpFile) return 0;
    file = utf16_to_utf8((const uint16_t *)info->lpFile);
    if (!file) return 0;
    unixify_if_missing(file);
    if (stat(file, &st) == 0 && in_path("xdg-open")) {
        argv[4] = file;
        if (posix_spawn(&pid, "/bin/sh", NULL, NULL, argv, environ) == 0) {
            while (waitpid(pid, &status, 0) < 0 && errno == EINTR) { }
            ok = 1;
        }
    }
    free(file);
    return ok;
}

/* ---- GetDiskFreeSpaceEx: statvfs of the folder (Ansi = UTF-8 path) ---- */
EXPORT BOOL GetDiskFreeSpaceEx(const char *dir, int64_t *freeToCaller, int64_t *total, int64_t *totalFree)
{
    struct statvfs sv;
    char *path;
    int rc;
    if (!dir) return 0;
    path = strdup(dir);
    if (!path) return 0;
    unixify_if_missing(path);
    rc = statvfs(path, &sv);
    free(path);
    if (rc != 0) return 0;
    if (freeToCaller) *freeToCaller = (int64_t)sv.f_bavail * (int64_t)sv.f_frsize;
    if (total) *total = (int64_t)sv.f_blocks * (int64_t)sv.f_frsize;
    if (totalFree) *totalFree = (int64_t)sv.f_bfree * (int64_t)sv.f_frsize;
    return 1;
}
