/* Stand-in for Windows' version.dll under Mono (loaded as libversion.so): reads the VS_VERSIONINFO
   resource out of a file's PE resources, and answers the sub-block "\" with its VS_FIXEDFILEINFO.
   Mono passes the program's strings in UTF-8; the path's Windows separators become '/'. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static uint32_t u16(const uint8_t *p) { return p[0] | p[1] << 8; }
static uint32_t u32(const uint8_t *p) { return u16(p) | u16(p + 2) << 16; }

/* The file's bytes, or NULL; *size gets their count. */
static uint8_t *load(const char *name, long *size)
{
    char p[4096];
    size_t i = 0;
    for (; name[i] && i + 1 < sizeof p; i++) p[i] = name[i] == '\\' ? '/' : name[i];
    p[i] = 0;
    FILE *f = fopen(p, "rb");
    if (!f) return NULL;
    uint8_t *d = NULL;
    if (fseek(f, 0, SEEK_END) == 0 && (*size = ftell(f)) > 0 && fseek(f, 0, SEEK_SET) == 0
        && (d = malloc(*size)) && fread(d, 1, *size, f) != (size_t)*size) { free(d); d = NULL; }
    fclose(f);
    return d;
}

/* The VS_VERSIONINFO block inside d, or NULL; *len gets its size. */
static const uint8_t *find(const uint8_t *d, long size, uint32_t *len)
{
    if (size < 64 || d[0] != 'M' || d[1] != 'Z') return NULL;
    uint32_t pe = u32(d + 0x3C);
    if (pe > size - 24 || memcmp(d + pe, "PE\0\0", 4)) return NULL;
    const uint8_t *coff = d + pe + 4, *opt = coff + 20;
    uint32_t sections = u16(coff + 2), optsize = u16(coff + 16);
    uint32_t dir = u16(opt) == 0x20B ? 112 : 96;
    if (pe + 24 + optsize + sections * 40 > size || dir + 24 > optsize) return NULL;
    uint32_t rva = u32(opt + dir + 16), base = 0;
    const uint8_t *sec = opt + optsize, *root = NULL;
    /* rva: the resource directory's address; base turns an address in its section into a file offset. */
    for (uint32_t i = 0; i < sections; i++, sec += 40)
        if (rva >= u32(sec + 12) && rva < u32(sec + 12) + u32(sec + 8)) {
            base = u32(sec + 12) - u32(sec + 20);
            root = d + rva - base;
        }
    if (!root || rva == 0 || root - d > size - 16) return NULL;
    /* Type RT_VERSION (16), then the first name and the first language beneath it. */
    uint32_t at = 0;
    for (int level = 0; level < 3; level++) {
        const uint8_t *r = root + at, *e = r + 16;
        if (r - d > size - 16) return NULL;
        uint32_t n = u16(r + 12) + u16(r + 14), found = 0;
        for (uint32_t i = 0; i < n && e - d <= size - 8; i++, e += 8)
            if (level > 0 || u32(e) == 16) { found = 1; break; }
        if (!found || !(u32(e + 4) & 0x80000000u) != (level == 2)) return NULL;
        at = u32(e + 4) & 0x7FFFFFFFu;
    }
    if (root + at - d > size - 16) return NULL;
    uint32_t data = u32(root + at) - base;
    *len = u32(root + at + 4);
    if (data > size || *len > size - data || *len < 6) return NULL;
    return d + data;
}

int GetFileVersionInfoSize(const char *name, uint32_t *handle)
{
    long size;
    uint32_t len = 0;
    uint8_t *d = load(name, &size);
    if (handle) *handle = 0;
    if (!d) return 0;
    if (!find(d, size, &len)) len = 0;
    free(d);
    return len;
}

int GetFileVersionInfo(const char *name, uint32_t handle, uint32_t n, void *out)
{
    long size;
    uint32_t len;
    uint8_t *d = load(name, &size);
    const uint8_t *v = d ? find(d, size, &len) : NULL;
    if (v) memcpy(out, v, len < n ? len : n);
    free(d);
    return v != NULL;
}

int VerQueryValue(const uint8_t *block, const char *sub, const void **value, uint32_t *len)
{
    if (!block || !sub || sub[0] != '\\' || sub[1] != 0 || u16(block + 2) == 0) return 0;
    /* The value follows the key "VS_VERSION_INFO" and its terminator, aligned to 4 bytes. */
    uint32_t at = 6;
    while (u16(block + at)) at += 2;
    *value = block + ((at + 2 + 3) & ~3u);
    *len = u16(block + 2);
    return 1;
}
