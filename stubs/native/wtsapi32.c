/* Stand-in for Windows' wtsapi32.dll: the session and process enumeration that TerminalServiceUtil
 * calls, answered for the current server (handle 0) from this machine's /proc. Each call hands out
 * one allocation holding the array, its strings and its user SIDs (S-1-22-1-<uid>), which
 * WTSFreeMemory overwrites and frees, so a read after it shows. Built as libwtsapi32.so for Mono. */
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERROR_INVALID_HANDLE 6
#define WTS_ACTIVE 0

typedef struct { int32_t SessionId; char *WinStationName; int32_t State; } WTS_SESSION_INFO;
typedef struct { int32_t SessionId; int32_t ProcessId; char *ProcessName; void *UserSid; } WTS_PROCESS_INFO;

typedef struct { int pid, session, tty; unsigned int uid; char comm[64]; } proc_t;

/* Reads pid's command name, session and terminal from /proc/<pid>/stat. */
static int read_proc(int pid, proc_t *p)
{
    char path[64], buf[1024], *open, *close;
    struct stat st;
    FILE *f;
    size_t len;
    snprintf(path, sizeof path, "/proc/%d/stat", pid);
    if (!(f = fopen(path, "r"))) return 0;
    len = fread(buf, 1, sizeof buf - 1, f);
    fclose(f);
    buf[len] = '\0';
    if (!(open = strchr(buf, '(')) || !(close = strrchr(buf, ')'))) return 0;
    len = close - open - 1 < (long)sizeof p->comm - 1 ? (size_t)(close - open - 1) : sizeof p->comm - 1;
    memcpy(p->comm, open + 1, len);
    p->comm[len] = '\0';
    p->pid = pid;
    if (sscanf(close + 2, "%*c %*d %*d %d %d", &p->session, &p->tty) != 2) return 0;
    snprintf(path, sizeof path, "/proc/%d", pid);
    p->uid = stat(path, &st) == 0 ? st.st_uid : 0;
    return 1;
}

/* Lists the running processes. */
static int list_procs(proc_t **procs)
{
    DIR *d = opendir("/proc");
    struct dirent *e;
    int n = 0;
    *procs = NULL;
    if (!d) return -1;
    while ((e = readdir(d))) {
        proc_t p;
        if (!isdigit((unsigned char)e->d_name[0]) || !read_proc(atoi(e->d_name), &p)) continue;
        *procs = realloc(*procs, sizeof(proc_t) * (n + 1));
        (*procs)[n++] = p;
    }
    closedir(d);
    return n;
}

/* The name of a session: its leader's terminal, or Services where it has none. */
static void station_name(int session, char *name, size_t size)
{
    proc_t leader;
    unsigned int major, minor;
    if (!read_proc(session, &leader) || leader.tty == 0) { snprintf(name, size, "Services"); return; }
    major = (leader.tty >> 8) & 0xfff;
    minor = (leader.tty & 0xff) | ((leader.tty >> 12) & 0xfff00);
    if (major >= 136 && major <= 143) snprintf(name, size, "pts/%u", (major - 136) * 256 + minor);
    else if (major == 4 && minor < 64) snprintf(name, size, "tty%u", minor);
    else if (major == 4) snprintf(name, size, "ttyS%u", minor - 64);
    else snprintf(name, size, "tty%u:%u", major, minor);
}

/* One block for a call's answer, with its size kept ahead of it for WTSFreeMemory. */
static char *wts_alloc(size_t size)
{
    size_t *block = malloc(sizeof(size_t) * 2 + size);
    block[0] = size;
    return (char *)(block + 2);
}

static int bad_server(void *server)
{
    if (server == NULL) return 0;
    errno = ERROR_INVALID_HANDLE;
    return 1;
}

int WTSEnumerateSessions(void *server, uint32_t reserved, uint32_t version, WTS_SESSION_INFO **infos, uint32_t *count)
{
    proc_t *procs;
    int n, i, j, found = 0, *ids;
    char (*names)[32];
    size_t text = 0;
    char *mem, *s;
    if (bad_server(server)) return 0;
    if ((n = list_procs(&procs)) < 0) return 0;
    ids = malloc(sizeof(int) * (n + 1));
    names = malloc(sizeof *names * (n + 1));
    for (i = 0; i < n; i++) {
        for (j = 0; j < found && ids[j] != procs[i].session; j++) ;
        if (j < found) continue;
        ids[found] = procs[i].session;
        station_name(procs[i].session, names[found], sizeof names[found]);
        text += strlen(names[found++]) + 1;
    }
    mem = wts_alloc(sizeof(WTS_SESSION_INFO) * found + text + 1);
    s = mem + sizeof(WTS_SESSION_INFO) * found;
    for (i = 0; i < found; i++) {
        WTS_SESSION_INFO *info = (WTS_SESSION_INFO *)mem + i;
        info->SessionId = ids[i];
        info->WinStationName = strcpy(s, names[i]);
        info->State = WTS_ACTIVE;
        s += strlen(s) + 1;
    }
    free(procs);
    free(ids);
    free(names);
    *infos = (WTS_SESSION_INFO *)mem;
    *count = found;
    return 1;
}

int WTSEnumerateProcesses(void *server, uint32_t reserved, uint32_t version, WTS_PROCESS_INFO **infos, uint32_t *count)
{
    proc_t *procs;
    int n, i;
    size_t text = 0;
    char *mem, *s;
    uint32_t *sids;
    if (bad_server(server)) return 0;
    if ((n = list_procs(&procs)) < 0) return 0;
    for (i = 0; i < n; i++) text += strlen(procs[i].comm) + 1;
    mem = wts_alloc(sizeof(WTS_PROCESS_INFO) * n + 16 * n + text + 1);
    sids = (uint32_t *)(mem + sizeof(WTS_PROCESS_INFO) * n);
    s = (char *)(sids + 4 * n);
    for (i = 0; i < n; i++) {
        WTS_PROCESS_INFO *info = (WTS_PROCESS_INFO *)mem + i;
        info->SessionId = procs[i].session;
        info->ProcessId = procs[i].pid;
        info->ProcessName = strcpy(s, procs[i].comm);
        /* Revision 1, two sub-authorities, authority 22; then 1 and the uid, little-endian. */
        memcpy(&sids[4 * i], "\x01\x02\x00\x00\x00\x00\x00\x16\x01\x00\x00\x00", 12);
        sids[4 * i + 3] = procs[i].uid;
        info->UserSid = &sids[4 * i];
        s += strlen(s) + 1;
    }
    free(procs);
    *infos = (WTS_PROCESS_INFO *)mem;
    *count = n;
    return 1;
}

void WTSFreeMemory(void *memory)
{
    size_t *block = (size_t *)memory - 2;
    memset(block, 0xdd, sizeof(size_t) * 2 + block[0]);
    free(block);
}
