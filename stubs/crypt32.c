/*
 * Stand-in for Windows' crypt32.dll (DPAPI), which is not to be had here: CryptProtectData and
 * CryptUnprotectData with the signatures src/GalveVo/DPAPI.vb declares, as Mono marshals them.
 * Mapped by a <dllmap> in src/App.config; built by the build with gcc.
 *
 * A blob is: the marker "DPAPISTB", the flags, the description, a random salt, a check value and
 * the data scrambled with a key stream from the current user (the machine with
 * CRYPTPROTECT_LOCAL_MACHINE), the entropy and the salt. Unprotecting with another entropy,
 * another user or a damaged blob fails and returns 0. Output memory comes from malloc, which is
 * what Marshal.FreeHGlobal frees under Mono.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <unistd.h>
#include <time.h>

typedef struct { uint32_t cbData; uint8_t *pbData; } DATA_BLOB;

#define CRYPTPROTECT_LOCAL_MACHINE 4
static const char MARKER[8] = { 'D', 'P', 'A', 'P', 'I', 'S', 'T', 'B' };

static uint64_t fnv(uint64_t h, const uint8_t *data, size_t len)
{
    for (size_t i = 0; i < len; i++) { h ^= data[i]; h *= 1099511628211ULL; }
    return h;
}

/* The key: the user's id, or the machine's id for machine-wide blobs. */
static uint64_t owner_key(uint32_t flags)
{
    uint64_t h = 14695981039346656037ULL;
    char buf[256] = { 0 };
    if (flags & CRYPTPROTECT_LOCAL_MACHINE) {
        FILE *f = fopen("/etc/machine-id", "r");
        if (!f || !fgets(buf, sizeof buf, f)) gethostname(buf, sizeof buf - 1);
        if (f) fclose(f);
        h = fnv(h, (const uint8_t *)"machine:", 8);
    } else {
        snprintf(buf, sizeof buf, "user:%u", (unsigned)getuid());
    }
    return fnv(h, (const uint8_t *)buf, strlen(buf));
}

static uint64_t seed_of(uint32_t flags, const DATA_BLOB *entropy, const uint8_t *salt)
{
    uint64_t h = owner_key(flags);
    if (entropy && entropy->pbData && entropy->cbData) h = fnv(h, entropy->pbData, entropy->cbData);
    h = fnv(h, (const uint8_t *)"|", 1);
    return fnv(h, salt, 8);
}

static uint64_t next(uint64_t *s)
{
    uint64_t z = (*s += 0x9E3779B97F4A7C15ULL);
    z = (z ^ (z >> 30)) * 0xBF58476D1CE4E5B9ULL;
    z = (z ^ (z >> 27)) * 0x94D049BB133111EBULL;
    return z ^ (z >> 31);
}

static void scramble(uint64_t seed, uint8_t *data, size_t len)
{
    uint64_t s = seed;
    for (size_t i = 0; i < len; i++) data[i] ^= (uint8_t)(next(&s) >> 24);
}

static uint64_t check_of(uint64_t seed, const uint8_t *plain, size_t len)
{
    return fnv(seed ^ 0x5A5A5A5A5A5A5A5AULL, plain, len);
}

static void put32(uint8_t *p, uint32_t v) { memcpy(p, &v, 4); }
static uint32_t get32(const uint8_t *p) { uint32_t v; memcpy(&v, p, 4); return v; }

int CryptProtectData(DATA_BLOB *in, const char *description, DATA_BLOB *entropy, void *reserved,
                     void *prompt, uint32_t flags, DATA_BLOB *out)
{
    (void)reserved; (void)prompt;
    if (!in || !out || (in->cbData && !in->pbData)) return 0;
    uint32_t desc_len = description ? (uint32_t)strlen(description) : 0;
    size_t total = 8 + 4 + 4 + desc_len + 8 + 8 + 4 + in->cbData;
    uint8_t *blob = malloc(total), *p = blob;
    if (!blob) return 0;
    uint8_t salt[8];
    uint64_t r = ((uint64_t)time(NULL) << 20) ^ (uint64_t)(uintptr_t)blob ^ (uint64_t)clock() ^ ((uint64_t)getpid() << 40);
    for (int i = 0; i < 8; i++) salt[i] = (uint8_t)(next(&r) >> 16);
    uint64_t seed = seed_of(flags, entropy, salt);
    uint64_t check = check_of(seed, in->pbData, in->cbData);
    memcpy(p, MARKER, 8); p += 8;
    put32(p, flags); p += 4;
    put32(p, desc_len); p += 4;
    memcpy(p, description, desc_len); p += desc_len;
    memcpy(p, salt, 8); p += 8;
    memcpy(p, &check, 8); p += 8;
    put32(p, in->cbData); p += 4;
    if (in->cbData) memcpy(p, in->pbData, in->cbData);
    scramble(seed, p, in->cbData);
    out->cbData = (uint32_t)total;
    out->pbData = blob;
    return 1;
}

/* The description pointer is left alone: Mono hands in its own buffer for it. */
int CryptUnprotectData(DATA_BLOB *in, void *description, DATA_BLOB *entropy, void *reserved,
                       void *prompt, uint32_t flags, DATA_BLOB *out)
{
    (void)description; (void)reserved; (void)prompt; (void)flags;
    if (!in || !out || !in->pbData || in->cbData < 8 + 4 + 4 + 8 + 8 + 4) return 0;
    const uint8_t *p = in->pbData, *end = in->pbData + in->cbData;
    if (memcmp(p, MARKER, 8) != 0) return 0;
    p += 8;
    uint32_t blob_flags = get32(p); p += 4;
    uint32_t desc_len = get32(p); p += 4;
    if ((size_t)(end - p) < (size_t)desc_len + 20) return 0;
    p += desc_len;
    const uint8_t *salt = p; p += 8;
    uint64_t check; memcpy(&check, p, 8); p += 8;
    uint32_t len = get32(p); p += 4;
    if ((size_t)(end - p) != len) return 0;
    uint8_t *plain = malloc(len ? len : 1);
    if (!plain) return 0;
    memcpy(plain, p, len);
    uint64_t seed = seed_of(blob_flags, entropy, salt);
    scramble(seed, plain, len);
    if (check_of(seed, plain, len) != check) { free(plain); return 0; }
    out->cbData = len;
    out->pbData = plain;
    return 1;
}
