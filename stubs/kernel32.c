/*
 * Stand-in for the Windows kernel32 calls that Module1 declares and Form1.Button6_Click
 * (強制終了) uses, built as libkernel32.so, which Mono loads for "kernel32". It lists the
 * machine's processes from /proc as a Toolhelp snapshot and ends a process with SIGKILL.
 * Handles are 32-bit Integers, as Module1 declares them.
 */
#include <ctype.h>
#include <dirent.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef struct {        /* PROCESSENTRY32 as Module1 declares it (ANSI) */
    int dwSize, cntUsage, th32ProcessID, th32DefaultHeapID, th32ModuleID;
    int cntThreads, th32ParentProcessID, pcPriClassBase, dwFlags;
    char szExeFile[260];
} PROCESSENTRY32;

#define HANDLES 64
#define FIRST_HANDLE 0x100

static struct handle {
    int used, pid;              /* pid: an OpenProcess handle */
    PROCESSENTRY32 *list;       /* list: a snapshot */
    int count, next;
} handles[HANDLES];

static int new_handle(void)
{
    int i;
    for (i = 0; i < HANDLES; i++)
        if (!handles[i].used) {
            memset(&handles[i], 0, sizeof handles[i]);
            handles[i].used = 1;
            return i;
        }
    return -1;
}

static struct handle *find(int h)
{
    h -= FIRST_HANDLE;
    return h >= 0 && h < HANDLES && handles[h].used ? &handles[h] : NULL;
}

static void read_entry(int pid, PROCESSENTRY32 *e)
{
    char path[64], line[512], exe[4096], *p;
    ssize_t n;
    FILE *f;

    memset(e, 0, sizeof *e);
    e->dwSize = sizeof *e;
    e->th32ProcessID = pid;
    snprintf(path, sizeof path, "/proc/%d/stat", pid);
    if ((f = fopen(path, "r"))) {
        if (fgets(line, sizeof line, f) && (p = strrchr(line, ')')))
            sscanf(p + 2, "%*c %d %*d %*d %*d %*d %*u %*u %*u %*u %*u %*u %*u %*d %*d %*d %*d %d",
                   &e->th32ParentProcessID, &e->cntThreads);
        fclose(f);
    }
    snprintf(path, sizeof path, "/proc/%d/exe", pid);
    if ((n = readlink(path, exe, sizeof exe - 1)) > 0) {
        exe[n] = 0;
        p = strrchr(exe, '/');
        snprintf(e->szExeFile, sizeof e->szExeFile, "%.259s", p ? p + 1 : exe);
        return;
    }
    snprintf(path, sizeof path, "/proc/%d/comm", pid);
    if ((f = fopen(path, "r"))) {
        if (fgets(e->szExeFile, sizeof e->szExeFile, f))
            e->szExeFile[strcspn(e->szExeFile, "\n")] = 0;
        fclose(f);
    }
}

int CreateToolhelp32Snapshot(int dwFlags, int th32ProcessID)
{
    struct dirent *d;
    DIR *dir;
    int h = new_handle(), size = 0;
    PROCESSENTRY32 *grown;

    (void)dwFlags;
    (void)th32ProcessID;
    if (h < 0 || !(dir = opendir("/proc"))) {
        if (h >= 0)
            handles[h].used = 0;
        return -1;
    }
    while ((d = readdir(dir))) {
        if (!isdigit((unsigned char)d->d_name[0]))
            continue;
        if (handles[h].count == size) {
            size = size ? size * 2 : 256;
            if (!(grown = realloc(handles[h].list, size * sizeof *grown)))
                break;
            handles[h].list = grown;
        }
        read_entry(atoi(d->d_name), &handles[h].list[handles[h].count++]);
    }
    closedir(dir);
    return FIRST_HANDLE + h;
}

int Process32Next(int hSnapshot, PROCESSENTRY32 *lppe)
{
    struct handle *s = find(hSnapshot);
    if (!s || !s->list || s->next >= s->count)
        return 0;
    *lppe = s->list[s->next++];
    return 1;
}

int Process32First(int hSnapshot, PROCESSENTRY32 *lppe)
{
    struct handle *s = find(hSnapshot);
    if (!s)
        return 0;
    s->next = 0;
    return Process32Next(hSnapshot, lppe);
}

int CloseHandle(int hObject)
{
    struct handle *s = find(hObject);
    if (!s)
        return 0;
    free(s->list);
    s->used = 0;
    return 1;
}

int OpenProcess(int dwDesiredAccess, int bInheritHandle, int dwProcessId)
{
    int h;
    (void)dwDesiredAccess;
    (void)bInheritHandle;
    if (dwProcessId <= 0 || kill(dwProcessId, 0) != 0 || (h = new_handle()) < 0)
        return 0;
    handles[h].pid = dwProcessId;
    return FIRST_HANDLE + h;
}

int TerminateProcess(int hProcess, int uExitCode)
{
    struct handle *p = find(hProcess);
    (void)uExitCode;
    return p && p->pid > 0 && kill(p->pid, SIGKILL) == 0;
}

int GetCurrentProcess(void)
{
    return -1;      /* the pseudo handle of the calling process */
}
