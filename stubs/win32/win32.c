/* Stand-in for the Windows DLLs advapi32.dll (service control manager) and kernel32.dll
 * (GetSystemTime), which 001's ServiceManagementUtilities and DateTimeUtilites call through
 * P/Invoke. Mono maps those DLL names to this library (Syncronizer.dll.config, dllmap).
 *
 * The service control manager keeps its services as record files in the folder named by the
 * setting SYNC_SERVICES_DIR: "<name>.service" (lower case) holds ServiceName, DisplayName,
 * ImagePath, Type, Start and ErrorControl; StartService starts the service's program (an .exe
 * under mono-service, with its lock file "<name>.lock" in the same folder; anything else
 * directly) and adds a "Started=<pid>" line. Handles are small nonzero numbers; 0 means
 * failure. */
#define _GNU_SOURCE
#include <ctype.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

#define MAX_HANDLES 256
enum { FREE, MANAGER, SERVICE };
static struct { int kind; char name[256]; } handles[MAX_HANDLES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static intptr_t new_handle(int kind, const char *name)
{
    intptr_t h = 0;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_HANDLES; i++)
        if (handles[i].kind == FREE) {
            handles[i].kind = kind;
            snprintf(handles[i].name, sizeof handles[i].name, "%s", name);
            h = i + 1;
            break;
        }
    pthread_mutex_unlock(&lock);
    return h;
}

static const char *handle_name(intptr_t h, int kind)
{
    if (h < 1 || h > MAX_HANDLES || handles[h - 1].kind != kind) return NULL;
    return handles[h - 1].name;
}

/* The record file of a service; 0 when the folder setting or the name is not usable. */
static int record_path(const char *name, const char *ext, char *path, size_t size)
{
    const char *dir = getenv("SYNC_SERVICES_DIR");
    if (!dir || !*dir || !name || !*name || strchr(name, '/')) return 0;
    int n = snprintf(path, size, "%s/", dir);
    for (const char *c = name; *c && n < (int)size - 1; c++) path[n++] = tolower((unsigned char)*c);
    return snprintf(path + n, size - n, "%s", ext) < (int)(size - n);
}

intptr_t OpenSCManager(const char *machine, const char *database, int access)
{
    struct stat st;
    const char *dir = getenv("SYNC_SERVICES_DIR");
    (void)database; (void)access;
    if (machine && *machine) return 0;          /* only this machine */
    if (!dir || stat(dir, &st) != 0 || !S_ISDIR(st.st_mode)) return 0;
    return new_handle(MANAGER, "");
}

intptr_t CreateService(intptr_t scm, const char *name, const char *display, int access, int type,
                       int start, int errorControl, const char *path, const char *group, int tagId,
                       const char *dependencies, const char *account, const char *password)
{
    char file[4096];
    (void)access; (void)group; (void)tagId; (void)dependencies; (void)account; (void)password;
    if (!handle_name(scm, MANAGER) || !path || !record_path(name, ".service", file, sizeof file)) return 0;
    int fd = open(file, O_WRONLY | O_CREAT | O_EXCL, 0644);   /* fails when the service exists */
    if (fd < 0) return 0;
    FILE *f = fdopen(fd, "w");
    fprintf(f, "ServiceName=%s\nDisplayName=%s\nImagePath=%s\nType=%d\nStart=%d\nErrorControl=%d\n",
            name, display ? display : name, path, type, start, errorControl);
    fclose(f);
    return new_handle(SERVICE, name);
}

intptr_t OpenService(intptr_t scm, const char *name, int desiredAccess)
{
    char file[4096];
    (void)desiredAccess;
    if (!handle_name(scm, MANAGER) || !record_path(name, ".service", file, sizeof file)) return 0;
    if (access(file, F_OK) != 0) return 0;      /* no such service */
    return new_handle(SERVICE, name);
}

int StartService(intptr_t service, int argc, const char *argv)
{
    char file[4096], lockfile[4096], line[4096], image[4096] = "";
    const char *name = handle_name(service, SERVICE);
    (void)argc; (void)argv;
    if (!name || !record_path(name, ".service", file, sizeof file)
        || !record_path(name, ".lock", lockfile, sizeof lockfile)) return 0;
    FILE *f = fopen(file, "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, "ImagePath=", 10) == 0) {
            snprintf(image, sizeof image, "%s", line + 10);
            image[strcspn(image, "\n")] = 0;
        }
    fclose(f);
    if (!*image) return 0;

    size_t len = strlen(image);
    int isExe = len > 4 && strcasecmp(image + len - 4, ".exe") == 0;
    char lockarg[4200];
    snprintf(lockarg, sizeof lockarg, "-l:%s", lockfile);

    /* The program runs in a grandchild of its own session. The child sends its pid on one
     * pipe; the grandchild sends errno on the other only when exec fails (closed on exec). */
    int pids[2], errs[2];
    if (pipe2(pids, O_CLOEXEC) != 0) return 0;
    if (pipe2(errs, O_CLOEXEC) != 0) { close(pids[0]); close(pids[1]); return 0; }
    pid_t child = fork();
    if (child == 0) {
        pid_t grandchild = fork();
        if (grandchild == 0) {
            setsid();
            if (isExe) execlp("mono-service", "mono-service", lockarg, image, (char *)NULL);
            else execl(image, image, (char *)NULL);
            int err = errno;
            if (write(errs[1], &err, sizeof err) < 0) _exit(127);
            _exit(127);
        }
        if (write(pids[1], &grandchild, sizeof grandchild) < 0) _exit(1);
        _exit(0);
    }
    close(pids[1]);
    close(errs[1]);
    pid_t pid = 0;
    int err = 0, ok = child > 0
        && read(pids[0], &pid, sizeof pid) == sizeof pid && pid > 0
        && read(errs[0], &err, sizeof err) == 0;   /* nothing: exec succeeded */
    close(pids[0]);
    close(errs[0]);
    if (child > 0) waitpid(child, NULL, 0);
    if (!ok) return 0;
    f = fopen(file, "a");
    if (f) { fprintf(f, "Started=%d\n", (int)pid); fclose(f); }
    return 1;
}

int DeleteService(intptr_t service)
{
    char file[4096];
    const char *name = handle_name(service, SERVICE);
    if (!name || !record_path(name, ".service", file, sizeof file)) return 0;
    return unlink(file) == 0;
}

int CloseServiceHandle(intptr_t h)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (h >= 1 && h <= MAX_HANDLES && handles[h - 1].kind != FREE) {
        handles[h - 1].kind = FREE;
        ok = 1;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

/* kernel32 GetSystemTime: the current time in UTC. */
typedef struct {
    uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

void GetSystemTime(SYSTEMTIME *st)
{
    struct timespec ts;
    struct tm tm;
    clock_gettime(CLOCK_REALTIME, &ts);
    gmtime_r(&ts.tv_sec, &tm);
    st->wYear = tm.tm_year + 1900;
    st->wMonth = tm.tm_mon + 1;
    st->wDayOfWeek = tm.tm_wday;
    st->wDay = tm.tm_mday;
    st->wHour = tm.tm_hour;
    st->wMinute = tm.tm_min;
    st->wSecond = tm.tm_sec;
    st->wMilliseconds = ts.tv_nsec / 1000000;
}
