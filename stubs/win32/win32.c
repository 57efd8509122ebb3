/* win32.c: a stand-in for Windows' KERNEL32, SHELL32 and USER32, for running DP5 on Linux.
 * Built as libdp5win32.so and mapped in by Mono <dllmap dll="KERNEL32" target="libdp5win32.so"/> (and SHELL32,
 * USER32). Disks are the regular files in the folder named by $DP5_DISKS, sorted by name (the first is
 * \\.\PhysicalDrive0; an empty file is a drive with no media). Volumes \\.\C: upward are the FAT and NTFS
 * partitions of each disk in turn: primary MBR entries in table order, then the logical drives of an extended
 * partition in chain order. Only the entry points the program calls are here. */
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <unistd.h>

#define EXPORT __attribute__((visibility("default")))
#define INVALID_HANDLE ((void *)-1)
#define SECTOR 512

static __thread uint32_t last_error;

/* errno too, so that Marshal.GetLastWin32Error (Mono saves errno after a SetLastError=true call) agrees. */
static void set_error(uint32_t code) { last_error = code; errno = (int)code; }

EXPORT uint32_t GetLastError(void) { return last_error; }

/* ---- disks and volumes ---- */

struct handle {
    struct handle *next; /* the list of open handles, so that a bad handle is recognised without reading it */
    int fd;
    int64_t base;     /* byte offset of the handle's first byte in the disk file */
    int64_t length;   /* bytes the handle can read */
    int64_t pos;
    int disk;         /* disk number */
    int volume;       /* 1 for a volume handle */
    int no_media;     /* 1 for a disk file of length 0 */
};

static int cmp_names(const void *a, const void *b) { return strcmp(*(char *const *)a, *(char *const *)b); }

/* The sorted paths of the disk files; returns the count, or -1 when $DP5_DISKS is unset or unreadable. */
static int list_disks(char ***out)
{
    const char *dir = getenv("DP5_DISKS");
    DIR *d;
    struct dirent *e;
    char **names = NULL;
    int n = 0, cap = 0;

    *out = NULL;
    if (dir == NULL || (d = opendir(dir)) == NULL)
        return -1;
    while ((e = readdir(d)) != NULL) {
        struct stat st;
        char *path = malloc(strlen(dir) + strlen(e->d_name) + 2);
        sprintf(path, "%s/%s", dir, e->d_name);
        if (stat(path, &st) != 0 || !S_ISREG(st.st_mode)) {
            free(path);
            continue;
        }
        if (n == cap) {
            cap = cap ? cap * 2 : 8;
            names = realloc(names, cap * sizeof *names);
        }
        names[n++] = path;
    }
    closedir(d);
    qsort(names, n, sizeof *names, cmp_names);
    *out = names;
    return n;
}

static void free_disks(char **names, int n)
{
    for (int i = 0; i < n; i++)
        free(names[i]);
    free(names);
}

static uint32_t le32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }

static int is_volume_type(int t) { return t == 1 || t == 4 || t == 6 || t == 0x0B || t == 0x0C || t == 0x0E || t == 7; }
static int is_extended_type(int t) { return t == 5 || t == 0x0F; }

/* Reads one sector with its 55 AA signature; returns 0 when it cannot be read or is no partition table. */
static int read_table(int fd, int64_t sector, unsigned char *buf)
{
    if (pread(fd, buf, SECTOR, sector * SECTOR) != SECTOR)
        return 0;
    return buf[510] == 0x55 && buf[511] == 0xAA;
}

/* Walks the volumes of one disk in letter order, counting *left down; when it reaches 0, stores that volume's
 * start sector and sector count and returns 1. */
static int find_volume(int fd, int *left, int64_t *start, int64_t *count)
{
    unsigned char mbr[SECTOR], ebr[SECTOR];
    int i, guard;

    if (!read_table(fd, 0, mbr))
        return 0;
    for (i = 0; i < 4; i++) {
        const unsigned char *p = mbr + 446 + 16 * i;
        if (is_volume_type(p[4]) && le32(p + 12) != 0 && (*left)-- == 0) {
            *start = le32(p + 8);
            *count = le32(p + 12);
            return 1;
        }
    }
    for (i = 0; i < 4; i++) {
        const unsigned char *p = mbr + 446 + 16 * i;
        int64_t ext = le32(p + 8), at = ext;
        if (!is_extended_type(p[4]))
            continue;
        for (guard = 0; guard < 256 && read_table(fd, at, ebr); guard++) {
            const unsigned char *entry = ebr + 446, *next = ebr + 462;
            if (is_volume_type(entry[4]) && le32(entry + 12) != 0 && (*left)-- == 0) {
                *start = at + le32(entry + 8);
                *count = le32(entry + 12);
                return 1;
            }
            if (!is_extended_type(next[4]) || le32(next + 8) == 0)
                break;
            at = ext + le32(next + 8);
        }
    }
    return 0;
}

static struct handle *open_handles;
static pthread_mutex_t handles_lock = PTHREAD_MUTEX_INITIALIZER;

static void *new_handle(int fd, int disk, int volume, int64_t base, int64_t length)
{
    struct handle *h = calloc(1, sizeof *h);
    h->fd = fd;
    h->disk = disk;
    h->volume = volume;
    h->base = base;
    h->length = length;
    h->no_media = !volume && length == 0;
    pthread_mutex_lock(&handles_lock);
    h->next = open_handles;
    open_handles = h;
    pthread_mutex_unlock(&handles_lock);
    return h;
}

/* The open handle p, or NULL (error 6) when p is none; with take set, it is also taken off the list. */
static struct handle *find_handle(void *p, int take)
{
    struct handle **at, *h;
    pthread_mutex_lock(&handles_lock);
    for (at = &open_handles; *at != NULL && *at != p; at = &(*at)->next)
        ;
    h = *at;
    if (h != NULL && take)
        *at = h->next;
    pthread_mutex_unlock(&handles_lock);
    if (h == NULL)
        set_error(6); /* ERROR_INVALID_HANDLE */
    return h;
}

static struct handle *get_handle(void *p) { return find_handle(p, 0); }

/* Copies a UTF-16 name into ASCII; returns 0 when it is too long or not ASCII. */
static int ascii_name(const uint16_t *w, char *out, size_t size)
{
    size_t i;
    for (i = 0; w[i] != 0; i++) {
        if (w[i] > 0x7F || i + 1 >= size)
            return 0;
        out[i] = (char)w[i];
    }
    out[i] = 0;
    return 1;
}

EXPORT void *CreateFileW(const uint16_t *name, uint32_t access, uint32_t share, void *sa, uint32_t disposition,
                         uint32_t flags, void *template_file)
{
    char s[64], **disks;
    const char *rest;
    int n, disk = -1, letter = -1, fd;
    (void)access; (void)share; (void)sa; (void)disposition; (void)flags; (void)template_file;

    if (name == NULL || !ascii_name(name, s, sizeof s) || strncmp(s, "\\\\.\\", 4) != 0) {
        set_error(2);
        return INVALID_HANDLE;
    }
    rest = s + 4;
    if (strncasecmp(rest, "PhysicalDrive", 13) == 0 && rest[13] != 0 && strspn(rest + 13, "0123456789") == strlen(rest + 13))
        disk = atoi(rest + 13);
    else if (((rest[0] >= 'A' && rest[0] <= 'Z') || (rest[0] >= 'a' && rest[0] <= 'z')) && rest[1] == ':' && rest[2] == 0)
        letter = (rest[0] & ~0x20) - 'A';
    else {
        set_error(2); /* ERROR_FILE_NOT_FOUND */
        return INVALID_HANDLE;
    }

    n = list_disks(&disks);
    if (n < 0) {
        set_error(3); /* ERROR_PATH_NOT_FOUND */
        return INVALID_HANDLE;
    }
    if (disk >= 0) {
        struct stat st;
        if (disk >= n || (fd = open(disks[disk], O_RDONLY | O_CLOEXEC)) < 0 || fstat(fd, &st) != 0) {
            free_disks(disks, n);
            set_error(2);
            return INVALID_HANDLE;
        }
        free_disks(disks, n);
        set_error(0);
        return new_handle(fd, disk, 0, 0, st.st_size);
    }
    /* A volume: count the volumes of the disks in turn from C: (letter 2). */
    {
        int left = letter - 2, i;
        int64_t start, count;
        for (i = 0; left >= 0 && i < n; i++) {
            if ((fd = open(disks[i], O_RDONLY | O_CLOEXEC)) < 0)
                continue;
            if (find_volume(fd, &left, &start, &count)) {
                free_disks(disks, n);
                set_error(0);
                return new_handle(fd, i, 1, start * SECTOR, count * SECTOR);
            }
            close(fd);
        }
    }
    free_disks(disks, n);
    set_error(2);
    return INVALID_HANDLE;
}

EXPORT int ReadFile(void *hp, void *buf, uint32_t n, uint32_t *nread, void *overlapped)
{
    struct handle *h = get_handle(hp);
    uint32_t done = 0;
    (void)overlapped;

    if (nread != NULL)
        *nread = 0;
    if (h == NULL)
        return 0;
    if (h->no_media) {
        set_error(21); /* ERROR_NOT_READY */
        return 0;
    }
    if (h->pos < h->length && (int64_t)n > h->length - h->pos)
        n = (uint32_t)(h->length - h->pos);
    if (h->pos >= h->length)
        n = 0;
    while (done < n) {
        ssize_t r = pread(h->fd, (char *)buf + done, n - done, h->base + h->pos + done);
        if (r < 0) {
            set_error(23); /* ERROR_CRC: the data cannot be read */
            return 0;
        }
        if (r == 0)
            break;
        done += (uint32_t)r;
    }
    h->pos += done;
    if (nread != NULL)
        *nread = done;
    set_error(0);
    return 1;
}

EXPORT int SetFilePointerEx(void *hp, int64_t distance, int64_t *newpos, uint32_t method)
{
    struct handle *h = get_handle(hp);
    int64_t at;

    if (h == NULL)
        return 0;
    if (method == 0)
        at = distance;
    else if (method == 1)
        at = h->pos + distance;
    else if (method == 2)
        at = h->length + distance;
    else {
        set_error(87); /* ERROR_INVALID_PARAMETER */
        return 0;
    }
    if (at < 0) {
        set_error(131); /* ERROR_NEGATIVE_SEEK */
        return 0;
    }
    h->pos = at;
    if (newpos != NULL)
        *newpos = at;
    set_error(0);
    return 1;
}

EXPORT int CloseHandle(void *hp)
{
    struct handle *h = find_handle(hp, 1);
    if (h == NULL)
        return 0;
    close(h->fd);
    free(h);
    set_error(0);
    return 1;
}

#define IOCTL_VOLUME_GET_VOLUME_DISK_EXTENTS 0x00560000u

struct disk_extent { uint32_t disk_number; uint32_t pad; int64_t starting_offset; int64_t extent_length; };
struct volume_disk_extents { uint32_t number_of_disk_extents; uint32_t pad; struct disk_extent extents[1]; };

EXPORT int DeviceIoControl(void *hp, uint32_t code, void *in, uint32_t in_size, void *out, uint32_t out_size,
                           uint32_t *returned, void *overlapped)
{
    struct handle *h = get_handle(hp);
    struct volume_disk_extents v;
    (void)in; (void)in_size; (void)overlapped;

    if (returned != NULL)
        *returned = 0;
    if (h == NULL)
        return 0;
    if (code != IOCTL_VOLUME_GET_VOLUME_DISK_EXTENTS || !h->volume) {
        set_error(1); /* ERROR_INVALID_FUNCTION */
        return 0;
    }
    if (out == NULL || out_size < sizeof v) {
        set_error(122); /* ERROR_INSUFFICIENT_BUFFER */
        return 0;
    }
    memset(&v, 0, sizeof v);
    v.number_of_disk_extents = 1;
    v.extents[0].disk_number = (uint32_t)h->disk;
    v.extents[0].starting_offset = h->base;
    v.extents[0].extent_length = h->length;
    memcpy(out, &v, sizeof v);
    if (returned != NULL)
        *returned = sizeof v;
    set_error(0);
    return 1;
}

/* ---- messages ---- */

static const char *message_text(uint32_t code)
{
    switch (code) {
    case 0: return "The operation completed successfully.";
    case 1: return "Incorrect function.";
    case 2: return "The system cannot find the file specified.";
    case 3: return "The system cannot find the path specified.";
    case 5: return "Access is denied.";
    case 6: return "The handle is invalid.";
    case 21: return "The device is not ready.";
    case 23: return "Data error (cyclic redundancy check).";
    case 87: return "The parameter is incorrect.";
    case 122: return "The data area passed to a system call is too small.";
    case 131: return "An attempt was made to move the file pointer before the beginning of the file.";
    default: return NULL;
    }
}

EXPORT uint32_t FormatMessageW(uint32_t flags, void *source, uint32_t id, uint32_t lang, uint16_t *buffer,
                               uint32_t size, void *args)
{
    char text[64];
    const char *m = message_text(id);
    uint32_t len, i;
    (void)flags; (void)source; (void)lang; (void)args;

    if (m == NULL) {
        snprintf(text, sizeof text, "Error %u", id);
        m = text;
    }
    len = (uint32_t)strlen(m);
    if (buffer == NULL) {
        set_error(87);
        return 0;
    }
    if (len + 1 > size) {
        set_error(122);
        return 0;
    }
    for (i = 0; i <= len; i++)
        buffer[i] = (unsigned char)m[i];
    set_error(0);
    return len;
}

/* Writes a UTF-16 string to f as UTF-8. */
static void put_utf8(FILE *f, const uint16_t *w)
{
    for (; w != NULL && *w != 0; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) {
            c = 0x10000 + ((c - 0xD800) << 10) + (w[1] - 0xDC00);
            w++;
        }
        if (c < 0x80)
            fputc((int)c, f);
        else if (c < 0x800)
            fprintf(f, "%c%c", 0xC0 | c >> 6, 0x80 | (c & 0x3F));
        else if (c < 0x10000)
            fprintf(f, "%c%c%c", 0xE0 | c >> 12, 0x80 | (c >> 6 & 0x3F), 0x80 | (c & 0x3F));
        else
            fprintf(f, "%c%c%c%c", 0xF0 | c >> 18, 0x80 | (c >> 12 & 0x3F), 0x80 | (c >> 6 & 0x3F), 0x80 | (c & 0x3F));
    }
}

/* KERNEL32: the space of the file system that holds the folder. */
EXPORT int GetDiskFreeSpaceExW(const uint16_t *dir, uint64_t *avail, uint64_t *total, uint64_t *total_free)
{
    char *path = NULL;
    size_t size;
    struct statvfs st;
    FILE *f = open_memstream(&path, &size);
    int ok;

    put_utf8(f, dir);
    fclose(f);
    ok = statvfs(path, &st) == 0;
    free(path);
    if (!ok) {
        set_error(3); /* ERROR_PATH_NOT_FOUND */
        return 0;
    }
    if (avail != NULL)
        *avail = (uint64_t)st.f_bavail * st.f_frsize;
    if (total != NULL)
        *total = (uint64_t)st.f_blocks * st.f_frsize;
    if (total_free != NULL)
        *total_free = (uint64_t)st.f_bfree * st.f_frsize;
    set_error(0);
    return 1;
}

/* ---- SHELL32 ---- */

EXPORT void *ShellExecuteW(void *hwnd, const uint16_t *verb, const uint16_t *file, const uint16_t *params,
                           const uint16_t *dir, int show)
{
    static const uint16_t open_verb[] = { 'o', 'p', 'e', 'n', 0 };
    const char *log = getenv("DP5_SHELL_LOG");
    FILE *f = (log != NULL && *log != 0) ? fopen(log, "a") : NULL;
    FILE *to = f != NULL ? f : stderr;
    (void)hwnd; (void)params; (void)dir; (void)show;

    put_utf8(to, verb != NULL && *verb != 0 ? verb : open_verb);
    fputc(' ', to);
    put_utf8(to, file);
    fputc('\n', to);
    if (f != NULL)
        fclose(f);
    else
        fflush(stderr);
    return (void *)42; /* more than 32: success */
}

EXPORT uintptr_t SHGetFileInfoW(const uint16_t *path, uint32_t attrs, void *info, uint32_t size, uint32_t flags)
{
    (void)path; (void)attrs; (void)flags;
    if (info != NULL)
        memset(info, 0, size);
    return 0;
}

/* ---- USER32 ---- */

EXPORT int DestroyIcon(void *icon) { (void)icon; return 1; }
EXPORT void *GetSystemMenu(void *hwnd, int revert) { (void)hwnd; (void)revert; return (void *)1; }
EXPORT int EnableMenuItem(void *menu, uint32_t item, uint32_t flags) { (void)menu; (void)item; (void)flags; return 0; }
