/* Stand-in for MediaInfo.DLL: a shim that hands each MediaInfo_* call on to Debian's libmediainfo
   (libmediainfo.so.0, loaded on its own so that its names and these do not meet), through its
   UTF-8 functions. Mono hands the strings over as UTF-8; the strings given back are UTF-16, as
   the Windows DLL's are, and stay valid until the next call on the same handle, as the library's
   own do. Handles are small numbers, so they fit in 32 bits. The functions are named Shim_*, and
   the dllmap of the assembly that calls them maps each MediaInfo_* name to its Shim_* function:
   the library calls its own MediaInfo_* names, which must not come here. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static struct {
    void *(*New)(void);
    void (*Delete)(void *);
    size_t (*Open)(void *, const char *);
    void (*Close)(void *);
    const char *(*Inform)(void *, size_t);
    const char *(*GetI)(void *, int, size_t, size_t, int);
    const char *(*Get)(void *, int, size_t, const char *, int, int);
    const char *(*Option)(void *, const char *, const char *);
    size_t (*State_Get)(void *);
    size_t (*Count_Get)(void *, int, size_t);
} lib;

#define MAX_HANDLES 256
/* Slot 0 answers the options asked without a handle. */
static struct { void *info; uint16_t *text; } handles[MAX_HANDLES];

static int load(void)
{
    static void *library;
    if (library)
        return 1;
    if (!(library = dlopen("libmediainfo.so.0", RTLD_NOW | RTLD_LOCAL)))
        return 0;
    const char *names[] = {"MediaInfoA_New", "MediaInfoA_Delete", "MediaInfoA_Open", "MediaInfoA_Close", "MediaInfoA_Inform",
                           "MediaInfoA_GetI", "MediaInfoA_Get", "MediaInfoA_Option", "MediaInfoA_State_Get", "MediaInfoA_Count_Get"};
    for (size_t i = 0; i < sizeof names / sizeof *names; i++)
        if (!(((void **)&lib)[i] = dlsym(library, names[i])))
            return 0;
    return 1;
}

static void *info_of(intptr_t handle)
{
    return handle > 0 && handle < MAX_HANDLES ? handles[handle].info : NULL;
}

/* The answer in UTF-16, kept in the handle's buffer. */
static const uint16_t *answer(intptr_t handle, const char *text)
{
    const unsigned char *p = (const unsigned char *)(text ? text : "");
    uint16_t *out = realloc(handles[handle].text, (strlen((const char *)p) + 1) * sizeof *out);
    size_t n = 0;
    if (!out)
        return NULL;
    while (*p) {
        uint32_t c = *p++;
        if (c >= 0xF0 && p[0] && p[1] && p[2]) { c = (c & 0x07) << 18 | (p[0] & 0x3F) << 12 | (p[1] & 0x3F) << 6 | (p[2] & 0x3F); p += 3; }
        else if (c >= 0xE0 && p[0] && p[1]) { c = (c & 0x0F) << 12 | (p[0] & 0x3F) << 6 | (p[1] & 0x3F); p += 2; }
        else if (c >= 0xC0 && p[0]) { c = (c & 0x1F) << 6 | (p[0] & 0x3F); p += 1; }
        if (c >= 0x10000) {
            out[n++] = 0xD800 + ((c - 0x10000) >> 10);
            c = 0xDC00 + ((c - 0x10000) & 0x3FF);
        }
        out[n++] = c;
    }
    out[n] = 0;
    return handles[handle].text = out;
}

intptr_t Shim_MediaInfo_New(void)
{
    for (intptr_t handle = 1; load() && handle < MAX_HANDLES; handle++)
        if (!handles[handle].info)
            return (handles[handle].info = lib.New()) ? handle : 0;
    return 0;
}

void Shim_MediaInfo_Delete(intptr_t handle)
{
    if (!info_of(handle))
        return;
    lib.Delete(handles[handle].info);
    free(handles[handle].text);
    handles[handle].info = handles[handle].text = NULL;
}

/* Backslashes in the path are taken as slashes. */
size_t Shim_MediaInfo_Open(intptr_t handle, const char *file)
{
    char path[4096];
    snprintf(path, sizeof path, "%s", file);
    for (char *c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    return info_of(handle) ? lib.Open(handles[handle].info, path) : 0;
}

void Shim_MediaInfo_Close(intptr_t handle)
{
    if (info_of(handle))
        lib.Close(handles[handle].info);
}

const uint16_t *Shim_MediaInfo_Inform(intptr_t handle, size_t reserved)
{
    return info_of(handle) ? answer(handle, lib.Inform(handles[handle].info, reserved)) : NULL;
}

const uint16_t *Shim_MediaInfo_GetI(intptr_t handle, size_t kind, size_t number, size_t parameter, size_t info)
{
    return info_of(handle) ? answer(handle, lib.GetI(handles[handle].info, (int)kind, number, parameter, (int)info)) : NULL;
}

const uint16_t *Shim_MediaInfo_Get(intptr_t handle, size_t kind, size_t number, const char *parameter, size_t info, size_t search)
{
    return info_of(handle) ? answer(handle, lib.Get(handles[handle].info, (int)kind, number, parameter, (int)info, (int)search)) : NULL;
}

const uint16_t *Shim_MediaInfo_Option(intptr_t handle, const char *option, const char *value)
{
    if (!load() || (handle && !info_of(handle)))
        return NULL;
    return answer(handle, lib.Option(handle ? handles[handle].info : NULL, option, value));
}

size_t Shim_MediaInfo_State_Get(intptr_t handle)
{
    return info_of(handle) ? lib.State_Get(handles[handle].info) : 0;
}

size_t Shim_MediaInfo_Count_Get(intptr_t handle, size_t kind, size_t number)
{
    return info_of(handle) ? lib.Count_Get(handles[handle].info, (int)kind, number) : 0;
}
