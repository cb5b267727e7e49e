/* Stand-in for the R320 unit's Windows (it can't be had here): loaded with LD_PRELOAD, and under the names
 * libewfapi.so, libUser32.so, libAdvapi32.so and libnetapi32.so that Mono looks for. It plays the unit on the
 * folder R320_UNIT names: C:\ and D:\ land in <unit>/C and <unit>/D, \\NAME\SHARE\ in the folder shared as SHARE,
 * and the unit's Windows state (EWF, computer name, shares, what happened) is kept in <unit>/state/. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <fcntl.h>
#include <limits.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <unistd.h>
#include <utime.h>

#define IS_SEP(c) ((c) == '\\' || (c) == '/')
#define REAL(name) static __typeof__(name) *real; if (!real) real = dlsym(RTLD_NEXT, #name)

/* ---- the unit's state: one small file a setting in <unit>/state/ ---- */

static int state_file(const char *key, char *file) {
    const char *unit = getenv("R320_UNIT");
    return unit && *unit && snprintf(file, PATH_MAX, "%s/state/%s", unit, key) < PATH_MAX;
}

static int get(const char *key, char *value, int size) {
    char file[PATH_MAX];
    FILE *f = state_file(key, file) ? fopen(file, "r") : NULL;
    if (!f) return 0;
    int ok = fgets(value, size, f) != NULL;
    fclose(f);
    value[strcspn(value, "\r\n")] = 0;
    return ok;
}

static void put(const char *key, const char *value) {
    char file[PATH_MAX];
    if (!state_file(key, file)) return;
    FILE *f = fopen(file, "w");
    if (f) { fprintf(f, "%s\n", value); fclose(f); }
}

/* Records what the unit does in <unit>/state/log and prints it. */
static void note(const char *format, ...) {
    char file[PATH_MAX], line[512];
    va_list args;
    va_start(args, format);
    vsnprintf(line, sizeof line, format, args);
    va_end(args);
    fprintf(stderr, "[unit] %s\n", line);
    FILE *f = state_file("log", file) ? fopen(file, "a") : NULL;
    if (f) { fprintf(f, "%s\n", line); fclose(f); }
}

/* ---- paths: drive and share paths land in the unit folder, each name matched as Windows does ---- */

/* The path of share SHARE, from the unit's list of shares (lines "NAME<tab>PATH"). */
static int share_path(const char *share, size_t length, char *path) {
    char file[PATH_MAX], line[PATH_MAX];
    FILE *f = state_file("shares", file) ? fopen(file, "r") : NULL;
    int found = 0;
    while (f && !found && fgets(line, sizeof line, f)) {
        char *tab = strchr(line, '\t');
        if (tab && (size_t)(tab - line) == length && !strncasecmp(line, share, length)) {
            line[strcspn(line, "\r\n")] = 0;
            strcpy(path, tab + 1);
            found = 1;
        }
    }
    if (f) fclose(f);
    return found;
}

/* Appends each name of rest to out, taking the spelling that the folder already holds when it has one. */
static const char *resolve(char *out, const char *rest) {
    REAL(opendir);
    while (*rest) {
        while (IS_SEP(*rest)) rest++;
        size_t length = strcspn(rest, "\\/");
        if (!length) break;
        size_t end = strlen(out);
        if (end + length + 2 > PATH_MAX) return NULL;
        DIR *dir = real(out);
        out[end] = '/';
        memcpy(out + end + 1, rest, length);
        out[end + 1 + length] = 0;
        for (struct dirent *entry; dir && (entry = readdir(dir));)
            if (strlen(entry->d_name) == length && !strncasecmp(entry->d_name, rest, length)) {
                strcpy(out + end + 1, entry->d_name);
                break;
            }
        if (dir) closedir(dir);
        rest += length;
    }
    return out;
}

static const char *map(const char *path, char *out) {
    const char *unit = getenv("R320_UNIT");
    if (!path || !unit || !*unit) return path;
    for (const char *s = path; *s; s++) {
        if (s != path && s[-1] != '/') continue;
        if (isalpha((unsigned char)s[0]) && s[1] == ':' && (IS_SEP(s[2]) || !s[2])) {
            if (snprintf(out, PATH_MAX, "%s/%c", unit, toupper((unsigned char)s[0])) >= PATH_MAX) return path;
            const char *mapped = resolve(out, s + 2);
            return mapped ? mapped : path;
        }
        if (IS_SEP(s[0]) && IS_SEP(s[1])) {
            char name[256], share[PATH_MAX];
            const char *host = s + 2, *shared = host + strcspn(host, "\\/");
            size_t length = strcspn(shared + 1, "\\/");
            if (!*shared || !length || !get("name", name, sizeof name) || strlen(name) != (size_t)(shared - host) ||
                strncasecmp(name, host, shared - host) || !share_path(shared + 1, length, share)) continue;
            strncat(share, "\\", PATH_MAX - strlen(share) - 1);
            strncat(share, shared + 1 + length, PATH_MAX - strlen(share) - 1);
            return map(share, out) == share ? path : out;
        }
    }
    return path;
}

#define WRAP1(ret, name, decl, ...) ret name decl { char b[PATH_MAX]; REAL(name); return real(map(path, b), ##__VA_ARGS__); }
WRAP1(int, stat, (const char *path, struct stat *st), st)
WRAP1(int, lstat, (const char *path, struct stat *st), st)
WRAP1(int, stat64, (const char *path, struct stat64 *st), st)
WRAP1(int, lstat64, (const char *path, struct stat64 *st), st)
WRAP1(int, access, (const char *path, int mode), mode)
WRAP1(int, rmdir, (const char *path))
WRAP1(int, unlink, (const char *path))
WRAP1(int, chmod, (const char *path, mode_t mode), mode)
WRAP1(DIR *, opendir, (const char *path))
WRAP1(char *, realpath, (const char *path, char *resolved), resolved)
WRAP1(ssize_t, readlink, (const char *path, char *buf, size_t size), buf, size)
WRAP1(int, utime, (const char *path, const struct utimbuf *times), times)
WRAP1(int, utimes, (const char *path, const struct timeval times[2]), times)
WRAP1(int, execve, (const char *path, char *const argv[], char *const envp[]), argv, envp)

/* Mono takes a drive path for one name, so it leaves its missing folders to Windows, which makes them all. */
int mkdir(const char *path, mode_t mode) {
    char b[PATH_MAX];
    const char *mapped = map(path, b);
    REAL(mkdir);
    for (char *sep = mapped == b ? strchr(b + strlen(getenv("R320_UNIT")) + 1, '/') : NULL; sep; sep = strchr(sep + 1, '/')) {
        *sep = 0;
        real(b, mode);
        *sep = '/';
    }
    return real(mapped, mode);
}

int rename(const char *from, const char *to) {
    char a[PATH_MAX], b[PATH_MAX];
    REAL(rename);
    return real(map(from, a), map(to, b));
}

#define WRAP_OPEN(name) int name(const char *path, int flags, ...) { \
    char b[PATH_MAX]; va_list args; va_start(args, flags); mode_t mode = va_arg(args, mode_t); va_end(args); \
    REAL(name); return real(map(path, b), flags, mode); }
WRAP_OPEN(open)
WRAP_OPEN(open64)

int gethostname(char *name, size_t size) {
    char current[256];
    REAL(gethostname);
    if (!get("name", current, sizeof current)) return real(name, size);
    snprintf(name, size, "%s", current);
    return 0;
}

/* ---- ewfapi.dll: the Enhanced Write Filter of volume C: ---- */

enum { EWF_HANDLE = 3, EWF_ENABLED = 0, EWF_DISABLED = 1 };

int EwfMgrOpenProtected(const uint8_t *volume) {
    const char *want = "\\\\.\\C:";
    for (int i = 0; i <= (int)strlen(want); i++)
        if (volume[2 * i] != (uint8_t)want[i] || volume[2 * i + 1]) return -1;
    return EWF_HANDLE;
}

/* The volume's configuration: its type (RAM) and its state for this boot. */
int32_t *EwfMgrGetProtectedVolumeConfig(int device) {
    static int32_t config[2];
    char state[32] = "DISABLED";
    if (device != EWF_HANDLE) return NULL;
    get("ewf", state, sizeof state);
    config[0] = 1;
    config[1] = strcmp(state, "ENABLED") ? EWF_DISABLED : EWF_ENABLED;
    return config;
}

static int ewf_next(int device, const char *state) {
    if (device != EWF_HANDLE) return 0;
    put("ewf.next", state);
    note("EWF %s at the next boot", state);
    return 1;
}

int EwfMgrEnable(int device) { return ewf_next(device, "ENABLED"); }
int EwfMgrDisable(int device, int commit) { return ewf_next(device, "DISABLED"); }
int EwfMgrCommit(int device) { note("EWF overlay committed"); return device == EWF_HANDLE; }
int EwfMgrClose(int device) { return device == EWF_HANDLE; }

/* ---- Kernel32 ---- */

int GetCurrentProcess(void) { return -1; }
int CloseHandle(int handle) { return 1; }
int FlushFileBuffers(int handle) { return 1; }

/* Types 4 and 5 (the physical NetBIOS and DNS names) take effect at the next boot. */
int SetComputerNameEx(int type, const char *name) {
    if ((type != 4 && type != 5) || !*name) return 0;
    put("name.next", name);
    note("computer name %s at the next boot", name);
    return 1;
}

/* ---- Advapi32: the process may shut the unit down once it enabled SeShutdownPrivilege ---- */

typedef struct { int32_t low, high; } LUID;
typedef struct { int32_t count; LUID luid; int32_t attributes; } TOKEN_PRIVILEGES;
enum { SE_SHUTDOWN_PRIVILEGE = 19, SE_PRIVILEGE_ENABLED = 2 };
static int may_shut_down;

int OpenProcessToken(int process, int access, int32_t *token) { *token = 5; return 1; }

int LookupPrivilegeValue(const char *system, const char *name, LUID *luid) {
    if (strcmp(name, "SeShutdownPrivilege")) return 0;
    luid->low = SE_SHUTDOWN_PRIVILEGE;
    luid->high = 0;
    return 1;
}

int AdjustTokenPrivileges(int token, int disable_all, const TOKEN_PRIVILEGES *state, int length, int previous, int returned) {
    if (state->count == 1 && state->luid.low == SE_SHUTDOWN_PRIVILEGE && !state->luid.high)
        may_shut_down = (state->attributes & SE_PRIVILEGE_ENABLED) != 0;
    return 1;
}

/* ---- User32: a reboot starts the next boot's settings; the shutdown flags power the unit off ---- */

enum { EWX_SHUTDOWN = 1, EWX_REBOOT = 2, EWX_POWEROFF = 8 };

int ExitWindowsEx(int flags, int reason) {
    char value[256];
    if (!may_shut_down) return 0;
    if (flags & EWX_REBOOT) {
        if (get("ewf.next", value, sizeof value)) put("ewf", value);
        if (get("name.next", value, sizeof value)) put("name", value);
        char file[PATH_MAX];
        if (state_file("ewf.next", file)) unlink(file);
        if (state_file("name.next", file)) unlink(file);
        note("reboot");
    } else if (flags & (EWX_SHUTDOWN | EWX_POWEROFF)) {
        note("power off");
    } else {
        return 0;
    }
    return 1;
}

/* ---- netapi32: shares of the unit's folders, level 2 (SHARE_INFO_2) ---- */

typedef struct {
    uint16_t *netname; uint32_t type; uint16_t *remark; uint32_t permissions, max_uses, current_uses;
    uint16_t *path, *passwd;
} SHARE_INFO_2;
enum { ERROR_ACCESS_DENIED = 5, ERROR_INVALID_LEVEL = 124, NERR_DuplicateShare = 2118 };

static void narrow(const uint16_t *wide, char *out, size_t size) {
    size_t i = 0;
    for (; wide && wide[i] && i + 1 < size; i++) out[i] = (char)wide[i];
    out[i] = 0;
}

int NetShareAdd(const uint16_t *server, int level, const SHARE_INFO_2 *info, int32_t *error) {
    char name[256], path[PATH_MAX], existing[PATH_MAX], file[PATH_MAX];
    if (level != 2) return ERROR_INVALID_LEVEL;
    narrow(info->netname, name, sizeof name);
    narrow(info->path, path, sizeof path);
    if (share_path(name, strlen(name), existing)) return NERR_DuplicateShare;
    FILE *f = state_file("shares", file) ? fopen(file, "a") : NULL;
    if (!f) return ERROR_ACCESS_DENIED;
    fprintf(f, "%s\t%s\n", name, path);
    fclose(f);
    note("share %s of %s", name, path);
    return 0;
}
