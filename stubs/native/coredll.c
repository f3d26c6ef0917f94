/* Stand-in for the device's system library coredll.dll: local heap below 2 GB (the library reads
   pointers as 32-bit values, as on the device), memory status and thread times from /proc,
   process permissions, the sound device (PlaySound accepts and traces) and the window message
   queue (PostMessageW / GetMessageW). */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <string.h>
#include <sys/mman.h>
#include <time.h>
#include "trace.h"

typedef struct { size_t size; size_t pad; } block;

void *LocalAlloc(uint32_t flags, uint32_t bytes)
{
    size_t size = bytes + sizeof(block);
    block *b = mmap(NULL, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (b == MAP_FAILED) return NULL;
    b->size = size;
    return b + 1;
}

void *LocalFree(void *mem)
{
    if (mem) {
        block *b = (block *)mem - 1;
        munmap(b, b->size);
    }
    return NULL;
}

void *LocalReAlloc(void *mem, uint32_t bytes, uint32_t flags)
{
    void *moved = LocalAlloc(flags, bytes);
    if (!moved) return NULL;
    size_t old = ((block *)mem - 1)->size - sizeof(block);
    memcpy(moved, mem, old < bytes ? old : bytes);
    LocalFree(mem);
    return moved;
}

typedef struct {
    uint32_t dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys, dwTotalPageFile, dwAvailPageFile,
        dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

static uint32_t clamp32(long long bytes)
{
    return bytes < 0 ? 0 : bytes > 0xFFFFFFFFLL ? 0xFFFFFFFFu : (uint32_t)bytes;
}

int GlobalMemoryStatus(MEMORYSTATUS *st)
{
    long long total = 0, avail = 0, swaptotal = 0, swapfree = 0, limit = 0, committed = 0, kb;
    char key[64];
    FILE *f = fopen("/proc/meminfo", "r");
    if (!f) return 0;
    while (fscanf(f, "%63s %lld kB", key, &kb) == 2) {
        if (!strcmp(key, "MemTotal:")) total = kb * 1024;
        else if (!strcmp(key, "MemAvailable:")) avail = kb * 1024;
        else if (!strcmp(key, "SwapTotal:")) swaptotal = kb * 1024;
        else if (!strcmp(key, "SwapFree:")) swapfree = kb * 1024;
        else if (!strcmp(key, "CommitLimit:")) limit = kb * 1024;
        else if (!strcmp(key, "Committed_AS:")) committed = kb * 1024;
    }
    fclose(f);
    st->dwLength = sizeof *st;
    st->dwMemoryLoad = total ? (uint32_t)(100 - avail * 100 / total) : 0;
    st->dwTotalPhys = clamp32(total);
    st->dwAvailPhys = clamp32(avail);
    st->dwTotalPageFile = clamp32(swaptotal);
    st->dwAvailPageFile = clamp32(swapfree);
    st->dwTotalVirtual = clamp32(limit);
    st->dwAvailVirtual = clamp32(limit - committed);
    return 1;
}

/* Times in 100-ns units from /proc/TID/stat: start time, no exit, kernel and user time. */
int GetThreadTimes(uint32_t tid, uint64_t *creation, uint64_t *exit, uint64_t *kernel, uint64_t *user)
{
    char path[64], buf[1024];
    snprintf(path, sizeof path, "/proc/%u/stat", tid);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    size_t n = fread(buf, 1, sizeof buf - 1, f);
    fclose(f);
    buf[n] = 0;
    char *p = strrchr(buf, ')');
    unsigned long long utime, stime, start;
    if (!p || sscanf(p + 2, "%*c %*d %*d %*d %*d %*d %*u %*u %*u %*u %*u %llu %llu %*d %*d %*d %*d %*d %*d %llu",
                     &utime, &stime, &start) != 3)
        return 0;
    uint64_t unit = 10000000ULL / (uint64_t)sysconf(_SC_CLK_TCK);
    *creation = start * unit;
    *exit = 0;
    *kernel = stime * unit;
    *user = utime * unit;
    return 1;
}

static uint32_t permissions = 1;

uint32_t GetCurrentPermissions(void) { return permissions; }

uint32_t SetProcPermissions(uint32_t p)
{
    uint32_t old = permissions;
    permissions = p;
    return old;
}

/* The sound is a WAV image in memory (SND_MEMORY) or NULL, which stops the sound playing. */
int PlaySound(const unsigned char *sound, int module, int flags)
{
    if (!sound) {
        trace("PlaySound stop");
    } else if (!memcmp(sound, "RIFF", 4) && !memcmp(sound + 8, "WAVE", 4)) {
        uint32_t size = sound[4] | sound[5] << 8 | sound[6] << 16 | (uint32_t)sound[7] << 24;
        trace("PlaySound WAVE %u bytes", size + 8);
    } else {
        trace("PlaySound not a WAVE");
        return 0;
    }
    return 1;
}

typedef struct {
    intptr_t hwnd;
    uint32_t message;
    intptr_t wParam, lParam;
    uint32_t time;
    int32_t x, y;
} MSG;

typedef struct posted { MSG msg; struct posted *next; } posted;

static posted *head, *tail;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t arrived = PTHREAD_COND_INITIALIZER;

int PostMessageW(intptr_t hwnd, uint32_t message, intptr_t wParam, intptr_t lParam)
{
    posted *p = calloc(1, sizeof *p);
    if (!p) return 0;
    p->msg.hwnd = hwnd;
    p->msg.message = message;
    p->msg.wParam = wParam;
    p->msg.lParam = lParam;
    pthread_mutex_lock(&lock);
    if (tail) tail->next = p; else head = p;
    tail = p;
    pthread_cond_signal(&arrived);
    pthread_mutex_unlock(&lock);
    return 1;
}

/* Waits for the next posted message; returns 0 for WM_QUIT, and -1 when none arrived within a
   quarter of a second, so that the waiting thread returns to the runtime, which can then shut down. */
int GetMessageW(MSG *msg, intptr_t hwnd, uint32_t min, uint32_t max)
{
    struct timespec until;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_nsec += 250000000L;
    if (until.tv_nsec >= 1000000000L) { until.tv_sec++; until.tv_nsec -= 1000000000L; }
    pthread_mutex_lock(&lock);
    while (!head && pthread_cond_timedwait(&arrived, &lock, &until) == 0) { }
    posted *p = head;
    if (p) {
        head = p->next;
        if (!head) tail = NULL;
    }
    pthread_mutex_unlock(&lock);
    if (!p) return -1;
    *msg = p->msg;
    free(p);
    return msg->message != 0x12;
}
