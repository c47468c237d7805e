/*
 * Stand-in for Windows CE's coredll, the device's system library, which can't be had off the
 * device. Mono loads it for the Declares in src/Form1.vb (see src/App.config). It holds only the
 * functions NDump calls, doing their work on this machine:
 *   - disks are raw image files named by the setting COREDLL_DISKS, entries split by ';', each
 *     "image[,device type[,profile]]" (type 2 and the image's file name when left out); the n-th
 *     entry is device DSKn:, 512 bytes per sector;
 *   - the registry serves HKLM\Drivers\Active with one subkey per disk whose Name is "DSKn:", and
 *     the store manager finds the same disks;
 *   - other names given to CreateFileW are real files; free space and memory are this machine's
 *     (bounded by the process's file-size and address-space limits, as a quota would).
 * Mono passes the Declares' strings and the CharSet.Auto structures as UTF-8/ANSI.
 */
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/resource.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <sys/sysinfo.h>
#include <unistd.h>

#define SECTOR 512
#define MAX_DISKS 11
#define MAX_HANDLES 64
#define HKLM 0x80000002u
#define HKEY_ACTIVE 0x100
#define HKEY_DISK 0x200 /* + disk index */
#define HANDLE_BASE 0x10
#define FIND_BASE 0x3000
#define INVALID_HANDLE ((intptr_t)-1)
#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_SECTOR_NOT_FOUND 27
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define IOCTL_DISK_GETINFO 0x71C00
#define IOCTL_DISK_DEVICE_INFO 0x71800
#define DISK_IOCTL_READ 2

typedef struct { char path[1024]; int type; char profile[32]; } disk_t;

typedef struct { int di_total_sectors, di_bytes_per_sect, di_cylinders, di_heads, di_sectors, di_flags; } DISK_INFO;
typedef struct { int cbSize; char szProfile[32]; int dwDeviceClass, dwDeviceType, dwDeviceFlags; } STORAGEDEVICEINFO;
typedef struct {
    int cbSize;
    char szDeviceName[8];
    char szStoreName[32];
    int dwDeviceClass, dwDeviceType;
    STORAGEDEVICEINFO sdi;
    int dwDeviceFlags;
    long long snNumSectors;
    int dwBytesPerSector;
    long long snFreeSectors, snBiggestPartCreatable, ftCreated, ftLastModified;
    int dwAttributes, dwPartitionCount, dwMountCount;
} STORAGEINFO;
typedef struct { void *sb_buf; int sb_len; } SG_BUF;
typedef struct { int sr_start, sr_num_sec, sr_num_sg, sr_status; void *sr_callback; SG_BUF sr_sglist[1]; } SG_REQ;
typedef struct { int dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys, dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual; } MEMORYSTATUS;

static struct { int used, fd, is_disk; disk_t disk; } handles[MAX_HANDLES];
static int finds[MAX_HANDLES]; /* next disk of each store search, 0 when free */

/* Reads the setting anew on each call, so the disks follow it. */
static int load_disks(disk_t *disks)
{
    const char *setting = getenv("COREDLL_DISKS");
    int n = 0;
    char copy[8192], *save = NULL, *entry;
    if (!setting) return 0;
    snprintf(copy, sizeof copy, "%s", setting);
    for (entry = strtok_r(copy, ";", &save); entry && n < MAX_DISKS; entry = strtok_r(NULL, ";", &save)) {
        char *type = strchr(entry, ','), *profile = NULL, *base;
        if (type) {
            *type++ = 0;
            profile = strchr(type, ',');
            if (profile) *profile++ = 0;
        }
        base = strrchr(entry, '/');
        snprintf(disks[n].path, sizeof disks[n].path, "%s", entry);
        disks[n].type = type && *type ? atoi(type) : 2;
        snprintf(disks[n].profile, sizeof disks[n].profile, "%s", profile ? profile : base ? base + 1 : entry);
        n++;
    }
    return n;
}

static long long disk_sectors(const disk_t *disk)
{
    struct stat st;
    return stat(disk->path, &st) == 0 ? st.st_size / SECTOR : 0;
}

static void device_info(const disk_t *disk, STORAGEDEVICEINFO *sdi)
{
    memset(sdi->szProfile, 0, sizeof sdi->szProfile);
    strncpy(sdi->szProfile, disk->profile, sizeof sdi->szProfile - 1);
    sdi->dwDeviceClass = 1; /* block device */
    sdi->dwDeviceType = disk->type;
    sdi->dwDeviceFlags = 0;
}

/* "DSKn:" names the n-th disk of the setting; -1 for any other name. */
static int disk_index(const char *name, int count)
{
    char *end;
    long n;
    if (strncasecmp(name, "DSK", 3) != 0) return -1;
    n = strtol(name + 3, &end, 10);
    return end != name + 3 && *end == ':' && n >= 1 && n <= count ? (int)n - 1 : -1;
}

static int slot_of(intptr_t h)
{
    intptr_t i = h - HANDLE_BASE;
    return i >= 0 && i < MAX_HANDLES && handles[i].used ? (int)i : -1;
}

/* A disk's handle keeps the entry it was opened from. */
static intptr_t new_handle(int fd, const disk_t *disk)
{
    int i;
    for (i = 0; i < MAX_HANDLES; i++)
        if (!handles[i].used) {
            handles[i].used = 1;
            handles[i].fd = fd;
            handles[i].is_disk = disk != NULL;
            if (disk) handles[i].disk = *disk;
            return HANDLE_BASE + i;
        }
    close(fd);
    return INVALID_HANDLE;
}

/* ---- registry ---- */

int RegOpenKeyExW(unsigned hKey, const char *subKey, int reserved, int sam, int *result)
{
    disk_t disks[MAX_DISKS];
    (void)reserved; (void)sam;
    if (hKey == HKLM && strcasecmp(subKey, "Drivers\\Active") == 0) {
        *result = HKEY_ACTIVE;
        return ERROR_SUCCESS;
    }
    if (hKey == HKEY_ACTIVE) {
        char *end;
        long n = strtol(subKey, &end, 10);
        if (end != subKey && *end == 0 && n >= 1 && n <= load_disks(disks)) {
            *result = HKEY_DISK + (int)n - 1;
            return ERROR_SUCCESS;
        }
    }
    return ERROR_FILE_NOT_FOUND;
}

int RegQueryInfoKeyW(int hKey, int cls, int cbCls, int reserved, int *subKeys, int maxSubKeyLen,
                     int maxClassLen, int values, int maxValueNameLen, int maxValueLen, int cbSecurity, int lastWrite)
{
    disk_t disks[MAX_DISKS];
    (void)cls; (void)cbCls; (void)reserved; (void)maxSubKeyLen; (void)maxClassLen; (void)values;
    (void)maxValueNameLen; (void)maxValueLen; (void)cbSecurity; (void)lastWrite;
    if (hKey == HKEY_ACTIVE) *subKeys = load_disks(disks);
    else if (hKey >= HKEY_DISK && hKey < HKEY_DISK + MAX_DISKS) *subKeys = 0;
    else return ERROR_INVALID_HANDLE;
    return ERROR_SUCCESS;
}

/* The subkeys are named "01", "02", ... like the device's active driver keys. */
int RegEnumKeyExW(int hKey, int index, char *name, int *cchName, int reserved, char *cls, int *cchCls, int *lastWrite)
{
    disk_t disks[MAX_DISKS];
    char key[16];
    (void)reserved; (void)cls; (void)cchCls; (void)lastWrite;
    if (hKey != HKEY_ACTIVE) return ERROR_INVALID_HANDLE;
    if (index < 0 || index >= load_disks(disks)) return ERROR_NO_MORE_ITEMS;
    snprintf(key, sizeof key, "%02d", index + 1);
    if ((int)strlen(key) >= *cchName) return ERROR_MORE_DATA;
    strcpy(name, key);
    *cchName = (int)strlen(key);
    return ERROR_SUCCESS;
}

int RegQueryValueExW(int hKey, const char *valueName, int reserved, int *type, char *data, int *cbData)
{
    char value[16];
    (void)reserved;
    if (hKey < HKEY_DISK || hKey >= HKEY_DISK + MAX_DISKS) return ERROR_INVALID_HANDLE;
    if (strcasecmp(valueName, "Name") != 0) return ERROR_FILE_NOT_FOUND;
    snprintf(value, sizeof value, "DSK%d:", hKey - HKEY_DISK + 1);
    *type = 1; /* REG_SZ */
    if ((int)strlen(value) + 1 > *cbData) return ERROR_MORE_DATA;
    strcpy(data, value);
    *cbData = (int)strlen(value) + 1;
    return ERROR_SUCCESS;
}

int RegCloseKey(int hKey)
{
    return hKey == HKEY_ACTIVE || (hKey >= HKEY_DISK && hKey < HKEY_DISK + MAX_DISKS) ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
}

/* ---- store manager ---- */

static int fill_store(int disk, STORAGEINFO *si)
{
    disk_t disks[MAX_DISKS];
    if (disk >= load_disks(disks) || si->cbSize < (int)sizeof *si) return 0;
    snprintf(si->szDeviceName, sizeof si->szDeviceName, "DSK%d:", (unsigned char)(disk + 1));
    snprintf(si->szStoreName, sizeof si->szStoreName, "%s", disks[disk].profile);
    si->dwDeviceClass = 1;
    si->dwDeviceType = disks[disk].type;
    si->sdi.cbSize = sizeof si->sdi;
    device_info(&disks[disk], &si->sdi);
    si->snNumSectors = disk_sectors(&disks[disk]);
    si->dwBytesPerSector = SECTOR;
    return 1;
}

intptr_t FindFirstStore(STORAGEINFO *si)
{
    int i;
    if (!fill_store(0, si)) return INVALID_HANDLE;
    for (i = 0; i < MAX_HANDLES; i++)
        if (!finds[i]) {
            finds[i] = 1;
            return FIND_BASE + i;
        }
    return INVALID_HANDLE;
}

int FindNextStore(intptr_t h, STORAGEINFO *si)
{
    intptr_t i = h - FIND_BASE;
    if (i < 0 || i >= MAX_HANDLES || !finds[i] || !fill_store(finds[i], si)) return 0;
    finds[i]++;
    return 1;
}

int FindCloseStore(intptr_t h)
{
    intptr_t i = h - FIND_BASE;
    if (i < 0 || i >= MAX_HANDLES || !finds[i]) return 0;
    finds[i] = 0;
    return 1;
}

/* ---- files and disks ---- */

intptr_t CreateFileW(const char *name, int access, int share, void *security, int disposition, int flags, void *tmpl)
{
    static const int dispositions[] = { 0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT, O_TRUNC };
    disk_t disks[MAX_DISKS];
    int count = load_disks(disks), disk = disk_index(name, count), mode, fd;
    unsigned rights = (unsigned)access & 0xC0000000u;
    (void)share; (void)security; (void)flags; (void)tmpl;
    if (disk >= 0) {
        fd = open(disks[disk].path, O_RDONLY);
        return fd < 0 ? INVALID_HANDLE : new_handle(fd, &disks[disk]);
    }
    if (disposition < 1 || disposition > 5) return INVALID_HANDLE;
    mode = rights == 0xC0000000u ? O_RDWR : rights == 0x40000000u ? O_WRONLY : O_RDONLY;
    fd = open(name, mode | dispositions[disposition], 0666);
    return fd < 0 ? INVALID_HANDLE : new_handle(fd, NULL);
}

int DeviceIoControl(intptr_t h, int code, void *in, int inSize, void *out, int outSize, int *returned, void *overlapped)
{
    int slot = slot_of(h);
    const disk_t *disk;
    (void)overlapped;
    if (slot < 0 || !handles[slot].is_disk) return 0;
    disk = &handles[slot].disk;
    if (code == IOCTL_DISK_GETINFO && out && outSize >= (int)sizeof(DISK_INFO)) {
        DISK_INFO *di = out;
        di->di_total_sectors = (int)disk_sectors(disk);
        di->di_bytes_per_sect = SECTOR;
        di->di_cylinders = di->di_total_sectors;
        di->di_heads = 1;
        di->di_sectors = 1;
        di->di_flags = 0;
        *returned = sizeof(DISK_INFO);
        return 1;
    }
    if (code == IOCTL_DISK_DEVICE_INFO && in && inSize >= (int)sizeof(STORAGEDEVICEINFO)
        && ((STORAGEDEVICEINFO *)in)->cbSize >= (int)sizeof(STORAGEDEVICEINFO)) {
        device_info(disk, in);
        *returned = sizeof(STORAGEDEVICEINFO);
        return 1;
    }
    if (code == DISK_IOCTL_READ && in && inSize >= (int)sizeof(SG_REQ)) {
        SG_REQ *req = in;
        long long offset = (long long)req->sr_start * SECTOR, left = (long long)req->sr_num_sec * SECTOR;
        int i;
        if (req->sr_start < 0 || req->sr_num_sec < 0 || req->sr_start + (long long)req->sr_num_sec > disk_sectors(disk)) {
            req->sr_status = ERROR_SECTOR_NOT_FOUND;
            return 0;
        }
        for (i = 0; i < req->sr_num_sg && left > 0; i++) {
            long long len = req->sr_sglist[i].sb_len < left ? req->sr_sglist[i].sb_len : left;
            if (pread(handles[slot].fd, req->sr_sglist[i].sb_buf, (size_t)len, offset) != len) {
                req->sr_status = ERROR_SECTOR_NOT_FOUND;
                return 0;
            }
            offset += len;
            left -= len;
        }
        req->sr_status = ERROR_SUCCESS;
        *returned = 0;
        return 1;
    }
    return 0;
}

int WriteFile(intptr_t h, const void *buffer, int size, int *written, void *overlapped)
{
    int slot = slot_of(h), done = 0;
    (void)overlapped;
    *written = 0;
    if (slot < 0 || handles[slot].is_disk) return 0;
    while (done < size) {
        ssize_t n = write(handles[slot].fd, (const char *)buffer + done, (size_t)(size - done));
        if (n <= 0) break;
        done += (int)n;
    }
    *written = done;
    return done == size;
}

int CloseHandle(intptr_t h)
{
    int slot = slot_of(h);
    if (slot < 0) return 0;
    handles[slot].used = 0;
    return close(handles[slot].fd) == 0;
}

/* ---- space, memory, sound ---- */

int GetDiskFreeSpaceExW(const char *dir, long long *availToCaller, long long *total, long long *totalFree)
{
    struct statvfs fs;
    struct rlimit limit;
    if (statvfs(dir && *dir ? dir : ".", &fs) != 0) return 0;
    *availToCaller = (long long)fs.f_bavail * fs.f_frsize;
    if (getrlimit(RLIMIT_FSIZE, &limit) == 0 && limit.rlim_cur != RLIM_INFINITY && (long long)limit.rlim_cur < *availToCaller)
        *availToCaller = (long long)limit.rlim_cur;
    *total = (long long)fs.f_blocks * fs.f_frsize;
    *totalFree = (long long)fs.f_bfree * fs.f_frsize;
    return 1;
}

static int clamp(long long value)
{
    return value < 0 ? 0 : value > 0x7FFFFFFF ? 0x7FFFFFFF : (int)value;
}

void GlobalMemoryStatus(MEMORYSTATUS *m)
{
    struct sysinfo info;
    struct rlimit limit;
    long long unit, used = 0, total = 0x7FFFFFFF;
    long pages = 0;
    FILE *statm = fopen("/proc/self/statm", "r");
    if (statm) {
        if (fscanf(statm, "%ld", &pages) == 1) used = (long long)pages * sysconf(_SC_PAGESIZE);
        fclose(statm);
    }
    sysinfo(&info);
    unit = info.mem_unit;
    m->dwLength = sizeof *m;
    m->dwMemoryLoad = info.totalram ? (int)(100 - 100 * (info.freeram + info.bufferram) / info.totalram) : 0;
    m->dwTotalPhys = clamp((long long)info.totalram * unit);
    m->dwAvailPhys = clamp((long long)(info.freeram + info.bufferram) * unit);
    m->dwTotalPageFile = clamp((long long)info.totalswap * unit);
    m->dwAvailPageFile = clamp((long long)info.freeswap * unit);
    /* The process's address space: its limit, less what it has mapped. */
    if (getrlimit(RLIMIT_AS, &limit) == 0 && limit.rlim_cur != RLIM_INFINITY) {
        total = (long long)limit.rlim_cur;
        m->dwAvailVirtual = clamp(total - used);
    } else {
        m->dwAvailVirtual = clamp(total);
    }
    m->dwTotalVirtual = clamp(total);
}

int MessageBeep(int type)
{
    (void)type;
    return 1;
}
