/* Stand-in for the Windows DLLs that WindowexeAllViewer calls (kernel32, iphlpapi, shell32,
 * user32), for running it under Mono on Linux. It answers from this machine: processes from
 * /proc, TCP connections from /proc/net/tcp, icons as libgdiplus bitmaps. win32.config maps the
 * DLL names to this library. Not used on Windows, where the real DLLs are called. */
#include <dirent.h>
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <arpa/inet.h>

typedef struct {            /* PROCESSENTRY32, with its name as CHAR[MAX_PATH] */
    uint32_t dwSize, cntUsage, th32ProcessID;
    uintptr_t th32DefaultHeapID;
    uint32_t th32ModuleID, cntThreads, th32ParentProcessID;
    int32_t pcPriClassBase;
    uint32_t dwFlags;
    char szExeFile[260];
} PROCESSENTRY32;

typedef struct { uint32_t state, localAddr, localPort, remoteAddr, remotePort, pid; } TCPROW;

enum { SNAPSHOT = 1, PROCESS };
typedef struct { int kind, count, next, pids[]; } HANDLE_DATA;

static void *new_handle(int kind, int count) {
    HANDLE_DATA *h = calloc(1, sizeof(HANDLE_DATA) + count * sizeof(int));
    h->kind = kind;
    h->count = count;
    return h;
}

/* The process ids in /proc. */
static int list_pids(int *pids, int max) {
    int n = 0;
    DIR *d = opendir("/proc");
    struct dirent *e;
    while (d && (e = readdir(d))) {
        int pid = atoi(e->d_name);
        if (pid > 0 && n < max) pids[n++] = pid;
    }
    if (d) closedir(d);
    return n;
}

void *CreateToolhelp32Snapshot(uint32_t flags, uint32_t pid) {
    static int pids[65536];
    int n = list_pids(pids, 65536);
    HANDLE_DATA *h = new_handle(SNAPSHOT, n);
    memcpy(h->pids, pids, n * sizeof(int));
    return h;
}

static int fill_entry(HANDLE_DATA *h, PROCESSENTRY32 *pe) {
    if (!h || h->kind != SNAPSHOT || !pe || pe->dwSize < sizeof(PROCESSENTRY32)) {
        errno = 87; /* ERROR_INVALID_PARAMETER */
        return 0;
    }
    while (h->next < h->count) {
        int pid = h->pids[h->next++];
        char path[64], stat[1024], exe[4096], *name;
        snprintf(path, sizeof path, "/proc/%d/stat", pid);
        FILE *f = fopen(path, "r");
        if (!f) continue; /* ended since the snapshot */
        size_t len = fread(stat, 1, sizeof stat - 1, f);
        fclose(f);
        stat[len] = 0;
        char *open = strchr(stat, '('), *close = strrchr(stat, ')');
        if (!open || !close) continue;
        *close = 0;
        int ppid = 0, threads = 0;
        /* after "(comm) ": state ppid ... and num_threads, the 18th field past the name */
        sscanf(close + 2, "%*c %d %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %d",
               &ppid, &threads);
        snprintf(path, sizeof path, "/proc/%d/exe", pid);
        ssize_t n = readlink(path, exe, sizeof exe - 1);
        if (n > 0) {
            exe[n] = 0;
            name = strrchr(exe, '/') + 1;
        } else {
            name = open + 1;
        }
        memset((char *)pe + sizeof(uint32_t), 0, sizeof(PROCESSENTRY32) - sizeof(uint32_t));
        pe->th32ProcessID = pid;
        pe->th32ParentProcessID = ppid;
        pe->cntThreads = threads;
        strncpy(pe->szExeFile, name, sizeof pe->szExeFile - 1);
        return 1;
    }
    errno = 18; /* ERROR_NO_MORE_FILES */
    return 0;
}

int Process32First(HANDLE_DATA *h, PROCESSENTRY32 *pe) {
    if (h && h->kind == SNAPSHOT) h->next = 0;
    return fill_entry(h, pe);
}

int Process32Next(HANDLE_DATA *h, PROCESSENTRY32 *pe) { return fill_entry(h, pe); }

int CloseHandle(HANDLE_DATA *h) {
    if (!h) return 0;
    free(h);
    return 1;
}

void *OpenProcess(uint32_t rights, int inherit, uint32_t pid) {
    char path[64];
    snprintf(path, sizeof path, "/proc/%u", pid);
    if (pid == 0 || access(path, F_OK) != 0) return NULL;
    HANDLE_DATA *h = new_handle(PROCESS, 1);
    h->pids[0] = pid;
    return h;
}

int QueryFullProcessImageName(HANDLE_DATA *h, uint32_t flags, char *name, uint32_t *size) {
    char path[64];
    if (!h || h->kind != PROCESS) return 0;
    snprintf(path, sizeof path, "/proc/%d/exe", h->pids[0]);
    ssize_t n = readlink(path, name, *size);
    if (n <= 0 || (uint32_t)n >= *size) return 0;
    name[n] = 0;
    *size = n;
    return 1;
}

uint32_t GetLongPathName(const char *shortPath, char *longPath, uint32_t length) {
    size_t n = strlen(shortPath);
    if (access(shortPath, F_OK) != 0) return 0;
    if (n >= length) return n + 1;
    memcpy(longPath, shortPath, n + 1);
    return n;
}

/* The owning process of a socket: the one whose /proc/<pid>/fd holds socket:[inode]. */
static uint32_t socket_owner(unsigned long inode) {
    static int pids[65536];
    char want[64], path[320], link[64];
    int n = list_pids(pids, 65536);
    snprintf(want, sizeof want, "socket:[%lu]", inode);
    for (int i = 0; i < n; i++) {
        snprintf(path, sizeof path, "/proc/%d/fd", pids[i]);
        DIR *d = opendir(path);
        struct dirent *e;
        while (d && (e = readdir(d))) {
            snprintf(path, sizeof path, "/proc/%d/fd/%s", pids[i], e->d_name);
            ssize_t len = readlink(path, link, sizeof link - 1);
            if (len > 0 && (link[len] = 0, strcmp(link, want) == 0)) {
                closedir(d);
                return pids[i];
            }
        }
        if (d) closedir(d);
    }
    return 0;
}

uint32_t GetExtendedTcpTable(void *table, uint32_t *size, int sort, uint32_t af, int tableClass,
                             uint32_t reserved) {
    /* Linux's TCP states 1..11 as MIB_TCP_STATE numbers them */
    static const uint32_t states[] = {0, 5, 3, 4, 6, 7, 11, 1, 8, 10, 2, 9};
    TCPROW *rows = NULL;
    uint32_t count = 0;
    char line[512];
    FILE *f = fopen("/proc/net/tcp", "r");
    if (!f) return 1; /* ERROR_INVALID_FUNCTION */
    fgets(line, sizeof line, f);
    while (fgets(line, sizeof line, f)) {
        unsigned int la, lp, ra, rp, st;
        unsigned long inode;
        if (sscanf(line, " %*d: %x:%x %x:%x %x %*s %*s %*s %*s %*s %lu", &la, &lp, &ra, &rp, &st,
                   &inode) != 6)
            continue;
        rows = realloc(rows, (count + 1) * sizeof(TCPROW));
        rows[count++] = (TCPROW){st < 12 ? states[st] : 0, la, htons(lp), ra, htons(rp),
                                 socket_owner(inode)};
    }
    fclose(f);
    uint32_t needed = sizeof(uint32_t) + count * sizeof(TCPROW);
    if (!table || *size < needed) {
        *size = needed;
        free(rows);
        return 122; /* ERROR_INSUFFICIENT_BUFFER */
    }
    memcpy(table, &count, sizeof count);
    memcpy((char *)table + sizeof count, rows, count * sizeof(TCPROW));
    free(rows);
    return 0;
}

/* Under Mono an HICON is a libgdiplus bitmap. */
static void *gdiplus(const char *name) {
    static void *lib;
    if (!lib) lib = dlopen("libgdiplus.so.0", RTLD_NOW);
    return lib ? dlsym(lib, name) : NULL;
}

void *ExtractAssociatedIcon(void *instance, const char *path, int32_t *index) {
    int (*create)(int, int, int, int, void *, void **) = gdiplus("GdipCreateBitmapFromScan0");
    void *bitmap = NULL;
    if (access(path, F_OK) != 0) {
        errno = 2; /* ERROR_FILE_NOT_FOUND */
        return NULL;
    }
    if (create && create(32, 32, 0, 0x26200A /* PixelFormat32bppARGB */, NULL, &bitmap) != 0) {
        struct { uint32_t version; void *callback; int noThread, noCodecs; } input = {1};
        uintptr_t token;
        int (*startup)(uintptr_t *, void *, void *) = gdiplus("GdiplusStartup");
        startup(&token, &input, NULL);
        create(32, 32, 0, 0x26200A, NULL, &bitmap);
    }
    /* a plain grey square, so that the placeholder shows */
    int (*context)(void *, void **) = gdiplus("GdipGetImageGraphicsContext");
    int (*clear)(void *, uint32_t) = gdiplus("GdipGraphicsClear");
    int (*release)(void *) = gdiplus("GdipDeleteGraphics");
    void *graphics = NULL;
    if (bitmap && context(bitmap, &graphics) == 0) {
        clear(graphics, 0xFFB0B0B0);
        release(graphics);
    }
    return bitmap;
}

int DestroyIcon(void *icon) {
    int (*dispose)(void *) = gdiplus("GdipDisposeImage");
    return icon && dispose && dispose(icon) == 0;
}
