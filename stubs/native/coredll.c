/* Stand-in for coredll.dll, the Windows CE system library of the handheld (Mono loads it as
 * libcoredll.so). Device key codes map to keys of the X keyboard on $DISPLAY (see README); hot
 * keys are kept per window id; memory figures are this machine's own. */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <dlfcn.h>
#include <stdint.h>
#include <stddef.h>
#include <stdio.h>
#include <unistd.h>
#include <sys/resource.h>
#include <sys/sysinfo.h>

static Display *display;
static int display_tried;
static void *hotkey_owner[256];

static KeySym keysym_for(int vk)
{
    if (vk >= 0xC1 && vk <= 0xC5) return XK_1 + (vk - 0xC1);   /* hardware buttons 1-5 */
    if (vk >= 0x30 && vk <= 0x39) return XK_0 + (vk - 0x30);
    if (vk >= 0x41 && vk <= 0x5A) return XK_a + (vk - 0x41);
    switch (vk) {
    case 0x26: return XK_Up;
    case 0x28: return XK_Down;
    case 0x25: return XK_Left;
    case 0x27: return XK_Right;
    case 0x0D: return XK_Return;
    case 0x86: return XK_space;                               /* action (enter) */
    }
    return NoSymbol;
}

short GetAsyncKeyState(int vk)
{
    char keys[32];
    KeySym sym = keysym_for(vk);
    KeyCode code;

    if (!display_tried) {
        display_tried = 1;
        display = XOpenDisplay(NULL);
    }
    if (!display || sym == NoSymbol) return 0;
    code = XKeysymToKeycode(display, sym);
    if (!code) return 0;
    XQueryKeymap(display, keys);
    return (keys[code / 8] & (1 << (code % 8))) ? (short)0x8000 : 0;
}

unsigned int RegisterHotKey(void *hwnd, int id, unsigned int modifiers, unsigned int vk)
{
    (void)modifiers; (void)vk;
    if (id < 0 || id > 255) return 0;
    if (hotkey_owner[id] && hotkey_owner[id] != hwnd) return 0;  /* held by another window */
    hotkey_owner[id] = hwnd;
    return 1;
}

unsigned int UnregisterFunc1(unsigned int modifiers, int id)
{
    (void)modifiers;
    if (id < 0 || id > 255) return 0;
    hotkey_owner[id] = NULL;
    return 1;
}

void *GetModuleHandle(const char *name)
{
    return dlopen(name, RTLD_LAZY | RTLD_NOLOAD);
}

typedef struct {
    uint32_t dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys;
    uint32_t dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

/* The structure holds 32-bit counts: larger figures read as 0xFFFFFFFF, as on Windows. */
static uint32_t cap(unsigned long long bytes)
{
    return bytes > 0xFFFFFFFFull ? 0xFFFFFFFFu : (uint32_t)bytes;
}

void GlobalMemoryStatus(MEMORYSTATUS *status)
{
    struct sysinfo si;
    struct rlimit as;
    unsigned long long unit, total, avail, virt, used_virt = 0;
    long pages;
    FILE *statm;

    sysinfo(&si);
    unit = si.mem_unit;
    total = (unsigned long long)sysconf(_SC_PHYS_PAGES) * sysconf(_SC_PAGESIZE);
    avail = (unsigned long long)sysconf(_SC_AVPHYS_PAGES) * sysconf(_SC_PAGESIZE);
    virt = (getrlimit(RLIMIT_AS, &as) == 0 && as.rlim_cur != RLIM_INFINITY)
        ? (unsigned long long)as.rlim_cur : (1ull << 47);
    statm = fopen("/proc/self/statm", "r");
    if (statm) {
        if (fscanf(statm, "%ld", &pages) == 1)
            used_virt = (unsigned long long)pages * sysconf(_SC_PAGESIZE);
        fclose(statm);
    }
    status->dwLength = sizeof(MEMORYSTATUS);
    status->dwMemoryLoad = total ? (uint32_t)((total - avail) * 100 / total) : 0;
    status->dwTotalPhys = cap(total);
    status->dwAvailPhys = cap(avail);
    status->dwTotalPageFile = cap(si.totalswap * unit);
    status->dwAvailPageFile = cap(si.freeswap * unit);
    status->dwTotalVirtual = cap(virt);
    status->dwAvailVirtual = cap(virt > used_virt ? virt - used_virt : 0);
}

int GetSystemMemoryDivision(int32_t *store_pages, int32_t *ram_pages, int32_t *page_size)
{
    long pages = sysconf(_SC_PHYS_PAGES);
    *store_pages = 0;                                   /* no object store here */
    *ram_pages = pages > 0x7FFFFFFF ? 0x7FFFFFFF : (int32_t)pages;
    *page_size = (int32_t)sysconf(_SC_PAGESIZE);
    return 1;
}
