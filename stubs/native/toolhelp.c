/* Stand-in for the device's toolhelp.dll: process and thread snapshots of this machine, read from
   /proc. A thread snapshot for a process id lists that process's threads; for 0, every thread. */
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define TH32CS_SNAPPROCESS 2
#define TH32CS_SNAPTHREAD 4

typedef struct {
    uint32_t dwSize, cntUsage, th32ProcessID, th32DefaultHeapID, th32ModuleID, cntThreads, th32ParentProcessID;
    int32_t pcPriClassBase;
    uint32_t dwFlags;
    uint16_t szExeFile[260];
    uint32_t th32MemoryBase, th32AccessKey;
} PROCESSENTRY32;

typedef struct {
    uint32_t dwSize, cntUsage, th32ThreadID, th32OwnerProcessID;
    int32_t tpBasePri, tpDeltaPri;
    uint32_t dwFlags, th32AccessKey, th32CurrentProcessID;
} THREADENTRY32;

typedef struct {
    PROCESSENTRY32 *processes;
    THREADENTRY32 *threads;
    int nprocesses, nthreads, nextprocess, nextthread;
} snapshot;

static int numeric(const char *name)
{
    if (!*name) return 0;
    for (; *name; name++) if (!isdigit((unsigned char)*name)) return 0;
    return 1;
}

static void add_threads(snapshot *s, uint32_t pid)
{
    char path[64];
    snprintf(path, sizeof path, "/proc/%u/task", pid);
    DIR *d = opendir(path);
    struct dirent *e;
    if (!d) return;
    while ((e = readdir(d))) {
        if (!numeric(e->d_name)) continue;
        s->threads = realloc(s->threads, (s->nthreads + 1) * sizeof *s->threads);
        THREADENTRY32 *t = &s->threads[s->nthreads++];
        memset(t, 0, sizeof *t);
        t->dwSize = sizeof *t;
        t->th32ThreadID = strtoul(e->d_name, NULL, 10);
        t->th32OwnerProcessID = pid;
    }
    closedir(d);
}

static void add_process(snapshot *s, uint32_t pid)
{
    char path[64], line[256], comm[260] = "";
    int threads = 0, ppid = 0;
    snprintf(path, sizeof path, "/proc/%u/status", pid);
    FILE *f = fopen(path, "r");
    if (!f) return;
    while (fgets(line, sizeof line, f)) {
        if (!strncmp(line, "Name:", 5)) sscanf(line + 5, " %259[^\n]", comm);
        else if (!strncmp(line, "PPid:", 5)) ppid = atoi(line + 5);
        else if (!strncmp(line, "Threads:", 8)) threads = atoi(line + 8);
    }
    fclose(f);
    s->processes = realloc(s->processes, (s->nprocesses + 1) * sizeof *s->processes);
    PROCESSENTRY32 *p = &s->processes[s->nprocesses++];
    memset(p, 0, sizeof *p);
    p->dwSize = sizeof *p;
    p->th32ProcessID = pid;
    p->th32ParentProcessID = ppid;
    p->cntThreads = threads;
    for (int i = 0; comm[i] && i < 259; i++) p->szExeFile[i] = (unsigned char)comm[i];
}

void *CreateToolhelp32Snapshot(uint32_t flags, uint32_t pid)
{
    snapshot *s = calloc(1, sizeof *s);
    DIR *d = (flags & TH32CS_SNAPPROCESS || pid == 0) ? opendir("/proc") : NULL;
    struct dirent *e;
    while (d && (e = readdir(d))) {
        if (!numeric(e->d_name)) continue;
        uint32_t id = strtoul(e->d_name, NULL, 10);
        if (flags & TH32CS_SNAPPROCESS) add_process(s, id);
        if (flags & TH32CS_SNAPTHREAD && pid == 0) add_threads(s, id);
    }
    if (d) closedir(d);
    if (flags & TH32CS_SNAPTHREAD && pid != 0) add_threads(s, pid);
    return s;
}

int Process32Next(snapshot *s, PROCESSENTRY32 *p)
{
    if (s->nextprocess >= s->nprocesses) return 0;
    *p = s->processes[s->nextprocess++];
    return 1;
}

int Process32First(snapshot *s, PROCESSENTRY32 *p)
{
    s->nextprocess = 0;
    return Process32Next(s, p);
}

int Thread32Next(snapshot *s, THREADENTRY32 *t)
{
    if (s->nextthread >= s->nthreads) return 0;
    *t = s->threads[s->nextthread++];
    return 1;
}

int Thread32First(snapshot *s, THREADENTRY32 *t)
{
    s->nextthread = 0;
    return Thread32Next(s, t);
}

int CloseToolhelp32Snapshot(snapshot *s)
{
    if (!s) return 0;
    free(s->processes);
    free(s->threads);
    free(s);
    return 1;
}
