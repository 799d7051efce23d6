/* Stand-in for kernel32.dll on Linux/Mono: the entry points the managed code declares
 * (DllImport / Declare Lib "kernel32"), built as libkernel32.so beside the assemblies.
 * Parameter and result sizes follow the managed declarations (Integer is 32-bit).
 *
 * Process handles (ParseHelpers.ShellAndWait): OpenProcess opens a pidfd for the process
 * id that VB's Shell returned, WaitForSingleObject polls it until the process has ended
 * or the timeout has passed, CloseHandle closes it. */
#define _GNU_SOURCE
#include <errno.h>
#include <poll.h>
#include <sys/syscall.h>
#include <unistd.h>

#ifndef SYS_pidfd_open
#define SYS_pidfd_open 434
#endif

#define INFINITE      0xFFFFFFFFu
#define WAIT_OBJECT_0 0x00000000u
#define WAIT_TIMEOUT  0x00000102u
#define WAIT_FAILED   0xFFFFFFFFu

/* HANDLE OpenProcess(DWORD dwDesiredAccess, BOOL bInheritHandle, DWORD dwProcessId):
 * NULL when the process does not exist. */
int OpenProcess(unsigned int dwDesiredAccess, int bInheritHandle, unsigned int dwProcessId)
{
    (void)dwDesiredAccess;
    (void)bInheritHandle;
    int fd = (int)syscall(SYS_pidfd_open, (pid_t)dwProcessId, 0);
    return fd < 0 ? 0 : fd;
}

/* DWORD WaitForSingleObject(HANDLE hHandle, DWORD dwMilliseconds): a process handle is
 * signalled when the process has ended. */
unsigned int WaitForSingleObject(int hHandle, unsigned int dwMilliseconds)
{
    struct pollfd pfd = { .fd = hHandle, .events = POLLIN };
    int timeout = dwMilliseconds == INFINITE ? -1
                : dwMilliseconds > 0x7FFFFFFFu ? 0x7FFFFFFF : (int)dwMilliseconds;
    int n;
    if (hHandle <= 0)
        return WAIT_FAILED;
    do
        n = poll(&pfd, 1, timeout);
    while (n < 0 && errno == EINTR);
    if (n < 0 || (pfd.revents & POLLNVAL))
        return WAIT_FAILED;
    return n == 0 ? WAIT_TIMEOUT : WAIT_OBJECT_0;
}

/* BOOL CloseHandle(HANDLE hObject) */
int CloseHandle(int hObject)
{
    return hObject > 0 && close(hObject) == 0;
}

/* ===== Resource API (ResToResX) ==========================================================
 * LoadLibraryA, EnumResourceTypesA/NamesA/LanguagesA, FindResourceExA, LoadResource,
 * LockResource, SizeofResource, FreeLibrary over the file that the link.exe stand-in writes:
 * the Win32 .res itself, a run of DWORD-aligned entries (DataSize, HeaderSize, TYPE, NAME,
 * DataVersion, MemoryFlags, LanguageId, Version, Characteristics, data), where TYPE and NAME
 * are 0xFFFF + a WORD id or a NUL-terminated UTF-16 string. The module is kept in memory
 * below 2 GB, as in the 32-bit process the managed code was written for (it reads pointers
 * as Int32). Names go out as ANSI strings (UTF-8, as Mono marshals ANSI), integer ids as
 * pointer values below 0x10000. Enumeration follows a linked image's resource directory:
 * named entries first, sorted without regard to case, then ids ascending; languages
 * ascending. FindResourceExA falls back from the language asked for to its neutral
 * sublanguage, then to LANG_NEUTRAL, then to the first language of the resource. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>

#define RES_IS_ID(p) (((uintptr_t)(p) >> 16) == 0)

typedef struct {
    const char *type, *name;
    unsigned short lang;
    const unsigned char *data;
    unsigned int size;
} res_entry;

typedef struct {
    size_t maplen;
    int count;
    res_entry *entries;
} res_module;

typedef int (*res_type_proc)(void *hModule, const char *type, void *lParam);
typedef int (*res_name_proc)(void *hModule, const char *type, const char *name, void *lParam);
typedef int (*res_lang_proc)(void *hModule, const char *type, const char *name, unsigned short lang, void *lParam);

static int res_cmp_key(const char *a, const char *b)
{
    if (RES_IS_ID(a) && RES_IS_ID(b))
        return (int)(uintptr_t)a - (int)(uintptr_t)b;
    if (RES_IS_ID(a) != RES_IS_ID(b))
        return RES_IS_ID(a) ? 1 : -1;
    return strcasecmp(a, b);
}

static int res_cmp_entry(const void *x, const void *y)
{
    const res_entry *a = x, *b = y;
    int c = res_cmp_key(a->type, b->type);
    if (c == 0)
        c = res_cmp_key(a->name, b->name);
    return c != 0 ? c : (int)a->lang - (int)b->lang;
}

/* Reads a TYPE or NAME field at *pos (below end): an id, or a UTF-16 string copied as UTF-8 to *str. */
static const char *res_read_key(const unsigned char *p, size_t *pos, size_t end, char **str)
{
    uint16_t c;
    char *s = *str, *start = *str;
    if (*pos + 4 <= end && (p[*pos] | p[*pos + 1] << 8) == 0xFFFF) {
        c = (uint16_t)(p[*pos + 2] | p[*pos + 3] << 8);
        *pos += 4;
        return (const char *)(uintptr_t)c;
    }
    for (; *pos + 2 <= end; *pos += 2) {
        c = (uint16_t)(p[*pos] | p[*pos + 1] << 8);
        if (c == 0)
            break;
        if (c < 0x80)
            *s++ = (char)c;
        else if (c < 0x800) {
            *s++ = (char)(0xC0 | c >> 6);
            *s++ = (char)(0x80 | (c & 0x3F));
        } else {
            *s++ = (char)(0xE0 | c >> 12);
            *s++ = (char)(0x80 | (c >> 6 & 0x3F));
            *s++ = (char)(0x80 | (c & 0x3F));
        }
    }
    *pos += 2;
    *s++ = 0;
    *str = s;
    return start;
}

void *LoadLibraryA(const char *lpLibFileName)
{
    FILE *f = fopen(lpLibFileName, "rb");
    long size;
    size_t pos = 0, maplen, max;
    res_module *m;
    unsigned char *data;
    char *strings;
    int flags = MAP_PRIVATE | MAP_ANONYMOUS;

    if (f == NULL)
        return NULL;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    rewind(f);
    /* Every entry header is at least 32 bytes; a string takes at most 3 UTF-8 bytes for 2. */
    max = (size_t)size / 32 + 1;
    maplen = sizeof(res_module) + max * sizeof(res_entry) + (size_t)size * 3;
#ifdef MAP_32BIT
    flags |= MAP_32BIT;
#endif
    m = mmap(NULL, maplen, PROT_READ | PROT_WRITE, flags, -1, 0);
    if (m == MAP_FAILED) {
        fclose(f);
        return NULL;
    }
    m->maplen = maplen;
    m->entries = (res_entry *)(m + 1);
    data = (unsigned char *)(m->entries + max);
    strings = (char *)(data + size);
    if (fread(data, 1, (size_t)size, f) != (size_t)size)
        size = -1;
    fclose(f);

    /* A .res starts with the empty entry: DataSize 0, HeaderSize 32, TYPE 0 and NAME 0. */
    if (size < 32 || memcmp(data, "\0\0\0\0\x20\0\0\0\xFF\xFF\0\0\xFF\xFF\0\0", 16) != 0) {
        munmap(m, maplen);
        errno = ENOEXEC;
        return NULL;
    }
    while (pos + 8 <= (size_t)size) {
        uint32_t dataSize = (uint32_t)(data[pos] | data[pos + 1] << 8 | data[pos + 2] << 16 | (uint32_t)data[pos + 3] << 24);
        uint32_t headerSize = (uint32_t)(data[pos + 4] | data[pos + 5] << 8 | data[pos + 6] << 16 | (uint32_t)data[pos + 7] << 24);
        size_t hdrEnd = pos + headerSize, key = pos + 8;
        res_entry *e = &m->entries[m->count];
        if (headerSize < 32 || hdrEnd + dataSize > (size_t)size) {
            munmap(m, maplen);
            errno = ENOEXEC;
            return NULL;
        }
        e->type = res_read_key(data, &key, hdrEnd - 16, &strings);
        e->name = res_read_key(data, &key, hdrEnd - 16, &strings);
        e->lang = (unsigned short)(data[hdrEnd - 10] | data[hdrEnd - 9] << 8);
        e->data = data + hdrEnd;
        e->size = dataSize;
        if (e->type != NULL)
            m->count++;
        pos = (hdrEnd + dataSize + 3) & ~(size_t)3;
    }
    qsort(m->entries, (size_t)m->count, sizeof(res_entry), res_cmp_entry);
    return m;
}

int FreeLibrary(void *hLibModule)
{
    res_module *m = hLibModule;
    return m != NULL && munmap(m, m->maplen) == 0;
}

int EnumResourceTypesA(void *hModule, res_type_proc lpEnumFunc, void *lParam)
{
    res_module *m = hModule;
    int i;
    for (i = 0; i < m->count; i++)
        if ((i == 0 || res_cmp_key(m->entries[i - 1].type, m->entries[i].type) != 0)
            && !lpEnumFunc(hModule, m->entries[i].type, lParam))
            return 0;
    return m->count > 0;
}

int EnumResourceNamesA(void *hModule, const char *lpType, res_name_proc lpEnumFunc, void *lParam)
{
    res_module *m = hModule;
    int i, found = 0;
    for (i = 0; i < m->count; i++)
        if (res_cmp_key(m->entries[i].type, lpType) == 0) {
            if ((!found || res_cmp_key(m->entries[i - 1].name, m->entries[i].name) != 0)
                && !lpEnumFunc(hModule, m->entries[i].type, m->entries[i].name, lParam))
                return 0;
            found = 1;
        }
    return found;
}

int EnumResourceLanguagesA(void *hModule, const char *lpType, const char *lpName, res_lang_proc lpEnumFunc, void *lParam)
{
    res_module *m = hModule;
    int i, found = 0;
    for (i = 0; i < m->count; i++)
        if (res_cmp_key(m->entries[i].type, lpType) == 0 && res_cmp_key(m->entries[i].name, lpName) == 0) {
            found = 1;
            if (!lpEnumFunc(hModule, m->entries[i].type, m->entries[i].name, m->entries[i].lang, lParam))
                return 0;
        }
    return found;
}

void *FindResourceExA(void *hModule, const char *lpType, const char *lpName, unsigned short wLanguage)
{
    res_module *m = hModule;
    unsigned short wanted[3] = { wLanguage, (unsigned short)(wLanguage & 0x3FF), 0 };
    res_entry *first = NULL;
    int i, w;
    for (w = 0; w < 3; w++)
        for (i = 0; i < m->count; i++)
            if (res_cmp_key(m->entries[i].type, lpType) == 0 && res_cmp_key(m->entries[i].name, lpName) == 0) {
                if (first == NULL)
                    first = &m->entries[i];
                if (m->entries[i].lang == wanted[w])
                    return &m->entries[i];
            }
    return first;
}

void *LoadResource(void *hModule, void *hResInfo)
{
    (void)hModule;
    return hResInfo == NULL ? NULL : (void *)((res_entry *)hResInfo)->data;
}

void *LockResource(void *hResData)
{
    return hResData;
}

unsigned int SizeofResource(void *hModule, void *hResInfo)
{
    (void)hModule;
    return hResInfo == NULL ? 0 : ((res_entry *)hResInfo)->size;
}
