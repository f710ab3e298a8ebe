/* Stand-in for kernel32.dll: GetPrivateProfileStringW reading INI files, GetShortPathNameW (Linux
   has no short names, so a path is its own short path), and a plain CD drive (see cdtoc.h) behind
   CreateFileA on "\\.\X:", DeviceIoControl, CloseHandle and GetDriveTypeA.
   Mono hands the strings of a Declare over as UTF-8, the "W" functions' too; the INI files are
   UTF-8 text, and backslashes in their paths are taken as slashes. */
#include <stdint.h>
#include <string.h>
#include <strings.h>
#include "cdtoc.h"

/* Copies at most size - 1 bytes, whole UTF-8 characters only; returns the characters copied. */
static int copy_utf8(const char *s, char *out, int size)
{
    int n = 0, chars = 0;
    while (s[n] && n < size - 1) {
        int len = (unsigned char)s[n] >= 0xF0 ? 4 : (unsigned char)s[n] >= 0xE0 ? 3 : (unsigned char)s[n] >= 0xC0 ? 2 : 1;
        if (n + len > size - 1)
            break;
        memcpy(out + n, s + n, len);
        n += len;
        chars++;
    }
    out[n] = 0;
    return chars;
}

static char *trim(char *s)
{
    char *end;
    while (*s == ' ' || *s == '\t')
        s++;
    end = s + strlen(s);
    while (end > s && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n'))
        *--end = 0;
    return s;
}

/* The value of key in [section], or the default; section and key names ignore case. */
int GetPrivateProfileStringW(const char *section, const char *key, const char *deflt,
                             char *result, int size, const char *file)
{
    char path[4096], line[4096], found[4096];
    int in_section = 0, have = 0;
    snprintf(path, sizeof path, "%s", file);
    for (char *c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    FILE *f = section && key ? fopen(path, "r") : NULL;
    while (f && !have && fgets(line, sizeof line, f)) {
        char *s = trim(line), *eq;
        size_t len = strlen(s);
        if (s[0] == '[' && len > 1 && s[len - 1] == ']') {
            s[len - 1] = 0;
            in_section = strcasecmp(trim(s + 1), section) == 0;
        } else if (in_section && s[0] != ';' && (eq = strchr(s, '='))) {
            *eq = 0;
            if (strcasecmp(trim(s), key) == 0) {
                strcpy(found, trim(eq + 1));
                have = 1;
            }
        }
    }
    if (f)
        fclose(f);
    return copy_utf8(have ? found : deflt ? deflt : "", result, size);
}

int GetShortPathNameW(const char *long_path, char *short_path, int size)
{
    int n = strlen(long_path);
    if (n >= size)
        return n + 1;
    memcpy(short_path, long_path, n + 1);
    return n;
}

#define INVALID_HANDLE ((intptr_t)-1)
#define DRIVE_HANDLE_BASE 0xCD00
#define DRIVE_NO_ROOT_DIR 1
#define DRIVE_CDROM 5
#define IOCTL_CDROM_READ_TOC 0x24000
#define IOCTL_STORAGE_CHECK_VERIFY 0x2D4800

intptr_t CreateFileA(const char *name, uint32_t access, uint32_t share, void *security,
                     uint32_t disposition, uint32_t flags, void *template_file)
{
    long frames[CD_MAX_ENTRIES];
    if (name[0] == '\\' && name[1] == '\\' && name[2] == '.' && name[3] == '\\' && name[5] == ':'
        && name[6] == 0 && cd_read_toc((unsigned char)name[4], frames) >= 0)
        return DRIVE_HANDLE_BASE + toupper(name[4]);
    return INVALID_HANDLE;
}

int CloseHandle(intptr_t handle)
{
    return handle != INVALID_HANDLE;
}

unsigned int GetDriveTypeA(const char *root)
{
    long frames[CD_MAX_ENTRIES];
    return root && root[0] && cd_read_toc((unsigned char)root[0], frames) >= 0 ? DRIVE_CDROM : DRIVE_NO_ROOT_DIR;
}

/* CHECK_VERIFY succeeds while a disc is in; READ_TOC fills a CDROM_TOC: a big-endian length,
   the first and last track, then per entry reserved, control/adr, number, reserved and the
   address as 0, minutes, seconds, frames. The lead-out is entry number 0xAA. */
int DeviceIoControl(intptr_t handle, uint32_t code, void *in, uint32_t in_size,
                    void *out, uint32_t out_size, uint32_t *returned, void *overlapped)
{
    long frames[CD_MAX_ENTRIES];
    int count = handle > DRIVE_HANDLE_BASE ? cd_read_toc((int)(handle - DRIVE_HANDLE_BASE), frames) : -1;
    uint32_t size = 4 + 8 * (count > 0 ? count : 0);
    unsigned char *toc = out;
    if (returned)
        *returned = 0;
    if (count < 2)
        return 0;
    if (code == IOCTL_STORAGE_CHECK_VERIFY)
        return 1;
    if (code != IOCTL_CDROM_READ_TOC || !out || out_size < size)
        return 0;
    memset(toc, 0, size);
    toc[0] = (size - 2) >> 8;
    toc[1] = (size - 2) & 0xFF;
    toc[2] = 1;
    toc[3] = count - 1;
    for (int i = 0; i < count; i++) {
        unsigned char *entry = toc + 4 + 8 * i;
        entry[1] = 0x10;
        entry[2] = i == count - 1 ? 0xAA : i + 1;
        entry[5] = frames[i] / (CD_FRAMES_PER_SECOND * 60);
        entry[6] = frames[i] / CD_FRAMES_PER_SECOND % 60;
        entry[7] = frames[i] % CD_FRAMES_PER_SECOND;
    }
    if (returned)
        *returned = size;
    return 1;
}
