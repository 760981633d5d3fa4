/* Stand-in for rapi.dll (the Remote API to a docked Windows CE handheld) as RAPI (003_SynoLin) calls
 * it, and for the kernel32.dll WaitForSingleObjectEx with which RAPI waits for the end of its init.
 * The handheld's files are kept in the folder named by the environment variable RAPI_DEVICE_DIR: the
 * handheld path \My Documents\a.dat is RAPI_DEVICE_DIR/My Documents/a.dat. The handheld counts as
 * docked while that folder exists. Built by 003_SynoLin/SynoLin.csproj; SynoLin.dll.config maps
 * rapi.dll, and kernel32.dll's WaitForSingleObjectEx, here under Mono. */
#define _GNU_SOURCE
#include <dirent.h>
#include <fcntl.h>
#include <fnmatch.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define S_OK 0u
#define E_FAIL 0x80004005u
#define INIT_EVENT 0x7A91 /* the event handle that CeRapiInitEx hands out */
#define WAIT_TIMEOUT 258u
#define WAIT_FAILED 0xFFFFFFFFu
#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define SLOTS 64

typedef struct { int32_t cbsize, heRapiInit, hrRapiInit; } RAPIINIT;

typedef struct {
    uint8_t ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
    uint32_t BatteryLifeTime, BatteryFullLifeTime;
    uint8_t Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3;
    uint32_t BackupBatteryLifeTime, BackupBatteryFullLifeTime;
} SYSTEM_POWER_STATUS_EX;

/* The record as RAPI.FIND_DATA lays it out. */
typedef struct {
    uint32_t attributes, created[2], accessed[2], written[2], sizeHigh, sizeLow, oid;
    uint16_t name[256];
} FIND_DATA;

/* Open files and searches; a handle is the slot index plus one. */
static struct { int used, fd; DIR *dir; char path[4096], pattern[1024]; } slot[SLOTS];

static int docked(void)
{
    const char *root = getenv("RAPI_DEVICE_DIR");
    struct stat st;
    return root && stat(root, &st) == 0 && S_ISDIR(st.st_mode);
}

/* RAPI_DEVICE_DIR + "/" + the handheld path (UTF-16, either separator) in UTF-8. */
static void local_path(const uint16_t *w, char *out, size_t size)
{
    size_t n = snprintf(out, size, "%s/", getenv("RAPI_DEVICE_DIR"));
    for (; w && *w && n + 5 < size; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) {
            c = 0x10000 + ((c - 0xD800) << 10) + (w[1] - 0xDC00);
            w++;
        }
        if (c == '\\') c = '/';
        if (c < 0x80) {
            out[n++] = c;
        } else if (c < 0x800) {
            out[n++] = 0xC0 | c >> 6;
            out[n++] = 0x80 | (c & 0x3F);
        } else if (c < 0x10000) {
            out[n++] = 0xE0 | c >> 12;
            out[n++] = 0x80 | (c >> 6 & 0x3F);
            out[n++] = 0x80 | (c & 0x3F);
        } else {
            out[n++] = 0xF0 | c >> 18;
            out[n++] = 0x80 | (c >> 12 & 0x3F);
            out[n++] = 0x80 | (c >> 6 & 0x3F);
            out[n++] = 0x80 | (c & 0x3F);
        }
    }
    out[n] = 0;
}

static void utf16_name(const char *s, uint16_t *out, int size)
{
    const unsigned char *p = (const unsigned char *)s;
    int n = 0;
    while (*p && n < size - 2) {
        uint32_t c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- > 0 && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 0x3F);
        if (c >= 0x10000) {
            c -= 0x10000;
            out[n++] = 0xD800 | c >> 10;
            out[n++] = 0xDC00 | (c & 0x3FF);
        } else {
            out[n++] = c;
        }
    }
    out[n] = 0;
}

static int new_slot(void)
{
    for (int i = 0; i < SLOTS; i++)
        if (!slot[i].used) {
            slot[i].used = 1;
            return i;
        }
    return -1;
}

static int file_slot(int handle)
{
    return handle > 0 && handle <= SLOTS && slot[handle - 1].used && !slot[handle - 1].dir ? handle - 1 : -1;
}

static void filetime(time_t t, uint32_t *ft)
{
    uint64_t v = ((uint64_t)t + 11644473600ull) * 10000000ull;
    ft[0] = (uint32_t)v;
    ft[1] = (uint32_t)(v >> 32);
}

uint32_t CeRapiInitEx(RAPIINIT *init)
{
    init->heRapiInit = INIT_EVENT;
    init->hrRapiInit = docked() ? S_OK : E_FAIL;
    return init->hrRapiInit;
}

uint32_t CeRapiUninit(void)
{
    return S_OK;
}

/* The init event is signalled once the handheld is docked. */
uint32_t WaitForSingleObjectEx(intptr_t handle, uint32_t ms, int alertable)
{
    if (handle != INIT_EVENT) return WAIT_FAILED;
    for (uint32_t waited = 0;; waited += 100) {
        if (docked()) return 0;
        if (ms != 0xFFFFFFFFu && waited >= ms) return WAIT_TIMEOUT;
        usleep(100000);
    }
}

/* The handheld is on its cradle; it has no battery reading to give. */
int32_t CeGetSystemPowerStatusEx(SYSTEM_POWER_STATUS_EX *status, int32_t update)
{
    memset(status, 0, sizeof *status);
    if (!docked()) return 0;
    status->ACLineStatus = 1;
    status->BatteryFlag = status->BackupBatteryFlag = 0xFF;
    status->BatteryLifePercent = status->BackupBatteryLifePercent = 0xFF;
    status->BatteryLifeTime = status->BatteryFullLifeTime = 0xFFFFFFFFu;
    status->BackupBatteryLifeTime = status->BackupBatteryFullLifeTime = 0xFFFFFFFFu;
    return 1;
}

int32_t CeCreateFile(const uint16_t *name, uint32_t access, int32_t share, int32_t security,
                     int32_t disposition, int32_t attributes, int32_t templateFile)
{
    static const int create[] = { 0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT, O_TRUNC };
    char path[4096];
    struct stat st;
    int i, fd, mode = (access & GENERIC_READ) && (access & GENERIC_WRITE) ? O_RDWR
                      : access & GENERIC_WRITE ? O_WRONLY : O_RDONLY;
    if (!docked() || disposition < 1 || disposition > 5) return -1;
    local_path(name, path, sizeof path);
    fd = open(path, mode | create[disposition], 0666);
    if (fd < 0) return -1;
    if (fstat(fd, &st) != 0 || S_ISDIR(st.st_mode) || (i = new_slot()) < 0) {
        close(fd);
        return -1;
    }
    slot[i].fd = fd;
    return i + 1;
}

int32_t CeReadFile(int32_t handle, uint8_t *buffer, int32_t count, int32_t *read_count, int32_t overlapped)
{
    int i = file_slot(handle);
    ssize_t r = 0;
    *read_count = 0;
    if (i < 0) return 0;
    while (*read_count < count && (r = read(slot[i].fd, buffer + *read_count, count - *read_count)) > 0)
        *read_count += r;
    return r >= 0;
}

int32_t CeWriteFile(int32_t handle, const uint8_t *buffer, int32_t count, int32_t *written, int32_t overlapped)
{
    int i = file_slot(handle);
    ssize_t r = 0;
    *written = 0;
    if (i < 0) return 0;
    while (*written < count && (r = write(slot[i].fd, buffer + *written, count - *written)) > 0)
        *written += r;
    return r >= 0;
}

uint32_t CeGetFileSize(intptr_t handle, uint32_t *sizeHigh)
{
    int i = file_slot((int)handle);
    struct stat st;
    if (i < 0 || fstat(slot[i].fd, &st) != 0) return 0xFFFFFFFFu;
    if (sizeHigh) *sizeHigh = (uint32_t)((uint64_t)st.st_size >> 32);
    return (uint32_t)st.st_size;
}

int32_t CeCloseHandle(int32_t handle)
{
    int i = file_slot(handle);
    if (i < 0) return 0;
    close(slot[i].fd);
    slot[i].used = 0;
    return 1;
}

int32_t CeDeleteFile(const uint16_t *name)
{
    char path[4096];
    if (!docked()) return 0;
    local_path(name, path, sizeof path);
    return unlink(path) == 0;
}

/* Fills data with the next entry of search i that matches its pattern. */
static int find_next(int i, FIND_DATA *data)
{
    char path[8192];
    struct dirent *e;
    struct stat st;
    while ((e = readdir(slot[i].dir)) != NULL) {
        if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")
            || fnmatch(slot[i].pattern, e->d_name, FNM_CASEFOLD) != 0)
            continue;
        snprintf(path, sizeof path, "%s/%s", slot[i].path, e->d_name);
        if (stat(path, &st) != 0) continue;
        memset(data, 0, sizeof *data);
        data->attributes = S_ISDIR(st.st_mode) ? 0x10 : 0x80;
        filetime(st.st_ctime, data->created);
        filetime(st.st_atime, data->accessed);
        filetime(st.st_mtime, data->written);
        data->sizeHigh = (uint32_t)((uint64_t)st.st_size >> 32);
        data->sizeLow = (uint32_t)st.st_size;
        utf16_name(e->d_name, data->name, 256);
        return 1;
    }
    return 0;
}

int32_t CeFindClose(int32_t handle)
{
    int i = handle - 1;
    if (handle < 1 || handle > SLOTS || !slot[i].dir) return 0;
    closedir(slot[i].dir);
    slot[i].dir = NULL;
    slot[i].used = 0;
    return 1;
}

int32_t CeFindFirstFile(const uint16_t *name, FIND_DATA *data)
{
    char path[4096], *last;
    int i;
    if (!docked()) return -1;
    local_path(name, path, sizeof path);
    last = strrchr(path, '/');
    if ((i = new_slot()) < 0) return -1;
    *last = 0;
    snprintf(slot[i].path, sizeof slot[i].path, "%s", path);
    snprintf(slot[i].pattern, sizeof slot[i].pattern, "%s", strcmp(last + 1, "*.*") ? last + 1 : "*");
    slot[i].dir = opendir(path);
    if (!slot[i].dir || !find_next(i, data)) {
        if (slot[i].dir) closedir(slot[i].dir);
        slot[i].dir = NULL;
        slot[i].used = 0;
        return -1;
    }
    return i + 1;
}

int32_t CeFindNextFile(int32_t handle, FIND_DATA *data)
{
    return handle >= 1 && handle <= SLOTS && slot[handle - 1].dir ? find_next(handle - 1, data) : 0;
}
