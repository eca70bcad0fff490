/* Stand-in for the Windows Service Control Manager (advapi32.dll), built as libadvapi32.so
 * for Mono. Only the functions that Form1 calls are here.
 * The service database is the folder named by the environment variable SCM_DIR. A service is
 * installed when a file named as the service is in that folder; the file holds the service's
 * state as its number (1 stopped, 2 start pending, 3 stop pending, 4 running, 7 paused, ...).
 * A failing call sets errno, which Mono hands to the program as the last Win32 error. */
#include <errno.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define MAX_HANDLES 64
#define SERVICE_CONTROL_STOP 1
#define SERVICE_STOPPED 1
#define SERVICE_START_PENDING 2
#define SERVICE_STOP_PENDING 3
#define SERVICE_RUNNING 4
#define SERVICE_PAUSED 7
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_SERVICE_CONTROL 1052
#define ERROR_SERVICE_ALREADY_RUNNING 1056
#define ERROR_SERVICE_DOES_NOT_EXIST 1060
#define ERROR_SERVICE_CANNOT_ACCEPT_CTRL 1061
#define ERROR_SERVICE_NOT_ACTIVE 1062
#define ERROR_DATABASE_DOES_NOT_EXIST 1065

typedef struct {
    int dwServiceType, dwCurrentState, dwControlsAccepted, dwWin32ExitCode,
        dwServiceSpecificExitCode, dwCheckPoint, dwWaitHint;
} SERVICE_STATUS;

/* Handle n is slot n - 1: the path of the service's file, or the database folder for an
 * SCM handle. An empty path is a free slot. */
static char handles[MAX_HANDLES][PATH_MAX];

static int fail(int error)
{
    errno = error;
    return 0;
}

static int new_handle(const char *path)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (handles[i][0] == 0) {
            snprintf(handles[i], PATH_MAX, "%s", path);
            return i + 1;
        }
    return fail(ERROR_INVALID_HANDLE);
}

static const char *handle_path(int h)
{
    return h >= 1 && h <= MAX_HANDLES && handles[h - 1][0] ? handles[h - 1] : NULL;
}

static int read_state(const char *path)
{
    int state = 0;
    FILE *f = fopen(path, "r");
    if (f) {
        if (fscanf(f, "%d", &state) != 1)
            state = 0;
        fclose(f);
    }
    return state;
}

static void write_state(const char *path, int state)
{
    FILE *f = fopen(path, "w");
    if (f) {
        fprintf(f, "%d\n", state);
        fclose(f);
    }
}

int OpenSCManagerW(void *machine, void *database, int access)
{
    struct stat st;
    const char *dir = getenv("SCM_DIR");
    if (dir == NULL || stat(dir, &st) != 0 || !S_ISDIR(st.st_mode))
        return fail(ERROR_DATABASE_DOES_NOT_EXIST);
    return new_handle(dir);
}

int OpenServiceA(int scm, const char *name, int access)
{
    char path[PATH_MAX];
    struct stat st;
    const char *dir = handle_path(scm);
    if (dir == NULL)
        return fail(ERROR_INVALID_HANDLE);
    snprintf(path, sizeof path, "%s/%s", dir, name);
    if (stat(path, &st) != 0 || !S_ISREG(st.st_mode))
        return fail(ERROR_SERVICE_DOES_NOT_EXIST);
    return new_handle(path);
}

int QueryServiceStatus(int svc, SERVICE_STATUS *status)
{
    const char *path = handle_path(svc);
    if (path == NULL)
        return fail(ERROR_INVALID_HANDLE);
    memset(status, 0, sizeof *status);
    status->dwCurrentState = read_state(path);
    /* A pending start or stop is reported once and has completed by the next query. */
    if (status->dwCurrentState == SERVICE_START_PENDING)
        write_state(path, SERVICE_RUNNING);
    else if (status->dwCurrentState == SERVICE_STOP_PENDING)
        write_state(path, SERVICE_STOPPED);
    return 1;
}

int StartServiceA(int svc, int argc, int argv)
{
    const char *path = handle_path(svc);
    if (path == NULL)
        return fail(ERROR_INVALID_HANDLE);
    if (read_state(path) != SERVICE_STOPPED)
        return fail(ERROR_SERVICE_ALREADY_RUNNING);
    write_state(path, SERVICE_START_PENDING);
    return 1;
}

int ControlService(int svc, int control, SERVICE_STATUS *status)
{
    const char *path = handle_path(svc);
    if (path == NULL)
        return fail(ERROR_INVALID_HANDLE);
    if (control != SERVICE_CONTROL_STOP)
        return fail(ERROR_INVALID_SERVICE_CONTROL);
    int state = read_state(path);
    if (state == SERVICE_STOPPED)
        return fail(ERROR_SERVICE_NOT_ACTIVE);
    if (state != SERVICE_RUNNING && state != SERVICE_PAUSED)
        return fail(ERROR_SERVICE_CANNOT_ACCEPT_CTRL);
    write_state(path, SERVICE_STOP_PENDING);
    memset(status, 0, sizeof *status);
    status->dwCurrentState = SERVICE_STOP_PENDING;
    return 1;
}

int CloseServiceHandle(int h)
{
    if (handle_path(h) == NULL)
        return fail(ERROR_INVALID_HANDLE);
    handles[h - 1][0] = 0;
    return 1;
}
