/*
 * Stand-in for the parts of Windows' kernel32 and advapi32 that the INIDatei files declare, which
 * are not to be had here: INI profile reads and writes, named mutexes, named shared memory and
 * FormatMessage, plus the two security-descriptor calls. Mapped for Mono by <dllmap> lines in
 * src/App.config; built by the build with gcc.
 *
 * How Mono hands the declared parameters over: every VB "Declare ... ByVal String" (A and W entry
 * points alike) arrives as a UTF-8 char* buffer whose contents Mono copies back into the string,
 * keeping its length; DllImport strings arrive as UTF-8 too. Byte() buffers arrive as a pointer to
 * the array itself. So the W entry points take UTF-8 names and values as well; they differ from
 * the A ones in the files they make (UTF-16 with a byte order mark) and in writing UTF-16 into the
 * section buffers. Counts are characters, as Windows gives them. Mono copies each string back
 * reading as many bytes as the string had characters, which fails on a string with non-ASCII
 * characters; so once read, such an input is rewritten in place with "?" for each of them (as an
 * ANSI conversion on Windows would show it), and the caller's call returns its result.
 *
 * INI files are matched as Windows does: section and key names without regard to case, a missing
 * key gives the default, a NULL key removes a section and a NULL value removes a key. Files with a
 * UTF-16LE byte order mark are read and written as UTF-16, others as UTF-8.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

/* ---------- text helpers ---------- */

static char *trim(char *s)
{
    while (*s == ' ' || *s == '\t') s++;
    size_t n = strlen(s);
    while (n > 0 && (s[n - 1] == ' ' || s[n - 1] == '\t' || s[n - 1] == '\r' || s[n - 1] == '\n')) s[--n] = 0;
    return s;
}

static size_t utf8_chars(const char *s, size_t bytes)
{
    size_t n = 0;
    for (size_t i = 0; i < bytes; i++) if (((unsigned char)s[i] & 0xC0) != 0x80) n++;
    return n;
}

/* Appends one UTF-16LE code unit sequence for the UTF-8 text; returns the number of units. */
static size_t utf8_to_utf16(const char *s, size_t bytes, uint16_t *out, size_t room)
{
    size_t n = 0, i = 0;
    while (i < bytes) {
        unsigned c = (unsigned char)s[i];
        uint32_t cp; int len;
        if (c < 0x80) { cp = c; len = 1; }
        else if ((c & 0xE0) == 0xC0) { cp = c & 0x1F; len = 2; }
        else if ((c & 0xF0) == 0xE0) { cp = c & 0x0F; len = 3; }
        else { cp = c & 0x07; len = 4; }
        for (int k = 1; k < len && i + k < bytes; k++) cp = (cp << 6) | ((unsigned char)s[i + k] & 0x3F);
        i += len;
        if (cp >= 0x10000) {
            if (n + 2 > room) break;
            cp -= 0x10000;
            out[n++] = (uint16_t)(0xD800 + (cp >> 10));
            out[n++] = (uint16_t)(0xDC00 + (cp & 0x3FF));
        } else {
            if (n + 1 > room) break;
            out[n++] = (uint16_t)cp;
        }
    }
    return n;
}

static char *utf16_to_utf8(const uint16_t *s, size_t units)
{
    char *out = malloc(units * 3 + 1), *p = out;
    for (size_t i = 0; i < units; i++) {
        uint32_t cp = s[i];
        if (cp >= 0xD800 && cp < 0xDC00 && i + 1 < units) { cp = 0x10000 + ((cp - 0xD800) << 10) + (s[i + 1] - 0xDC00); i++; }
        if (cp < 0x80) *p++ = (char)cp;
        else if (cp < 0x800) { *p++ = (char)(0xC0 | (cp >> 6)); *p++ = (char)(0x80 | (cp & 0x3F)); }
        else if (cp < 0x10000) { *p++ = (char)(0xE0 | (cp >> 12)); *p++ = (char)(0x80 | ((cp >> 6) & 0x3F)); *p++ = (char)(0x80 | (cp & 0x3F)); }
        else { *p++ = (char)(0xF0 | (cp >> 18)); *p++ = (char)(0x80 | ((cp >> 12) & 0x3F)); *p++ = (char)(0x80 | ((cp >> 6) & 0x3F)); *p++ = (char)(0x80 | (cp & 0x3F)); }
    }
    *p = 0;
    return out;
}

/* Makes an input string's first (character count) bytes valid text for Mono's copy back. */
static void settle(char *s)
{
    if (!s) return;
    size_t bytes = strlen(s), chars = utf8_chars(s, bytes);
    if (chars == bytes) return;
    size_t n = 0;
    for (size_t i = 0; i < bytes; i++) {
        unsigned char c = (unsigned char)s[i];
        if (c < 0x80) s[n++] = (char)c;
        else if ((c & 0xC0) != 0x80) s[n++] = '?';
    }
    s[n] = 0;
}

/* ---------- INI files ---------- */

typedef struct { char **lines; size_t count; int utf16; } ini_t;

static pthread_mutex_t ini_lock = PTHREAD_MUTEX_INITIALIZER;

static void ini_add(ini_t *ini, size_t at, const char *line)
{
    ini->lines = realloc(ini->lines, (ini->count + 1) * sizeof(char *));
    memmove(ini->lines + at + 1, ini->lines + at, (ini->count - at) * sizeof(char *));
    ini->lines[at] = strdup(line);
    ini->count++;
}

static void ini_remove(ini_t *ini, size_t at)
{
    free(ini->lines[at]);
    memmove(ini->lines + at, ini->lines + at + 1, (ini->count - at - 1) * sizeof(char *));
    ini->count--;
}

/* Windows paths separate folders with backslashes. */
static FILE *open_file(const char *path, const char *mode)
{
    char native[4096];
    snprintf(native, sizeof native, "%s", path);
    for (char *p = native; *p; p++) if (*p == '\\') *p = '/';
    return fopen(native, mode);
}

static int ini_load(const char *path, ini_t *ini)
{
    memset(ini, 0, sizeof *ini);
    if (!path) return 0;
    FILE *f = open_file(path, "rb");
    if (!f) return 0;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *raw = malloc(size + 2);
    size_t got = fread(raw, 1, size, f);
    fclose(f);
    raw[got] = raw[got + 1] = 0;
    char *text;
    if (got >= 2 && (unsigned char)raw[0] == 0xFF && (unsigned char)raw[1] == 0xFE) {
        ini->utf16 = 1;
        text = utf16_to_utf8((const uint16_t *)(raw + 2), (got - 2) / 2);
    } else if (got >= 3 && memcmp(raw, "\xEF\xBB\xBF", 3) == 0) {
        text = strdup(raw + 3);
    } else {
        text = strdup(raw);
    }
    free(raw);
    char *start = text;
    for (char *p = text;; p++) {
        if (*p == '\n' || *p == 0) {
            int end = *p == 0;
            *p = 0;
            size_t n = strlen(start);
            if (n && start[n - 1] == '\r') start[n - 1] = 0;
            if (!(end && *start == 0)) ini_add(ini, ini->count, start);
            if (end) break;
            start = p + 1;
        }
    }
    free(text);
    return 1;
}

static int ini_save(const char *path, ini_t *ini)
{
    size_t len = 0;
    for (size_t i = 0; i < ini->count; i++) len += strlen(ini->lines[i]) + 2;
    char *text = malloc(len + 1), *p = text;
    for (size_t i = 0; i < ini->count; i++) p += sprintf(p, "%s\r\n", ini->lines[i]);
    FILE *f = open_file(path, "wb");
    if (!f) { free(text); return 0; }
    if (ini->utf16) {
        uint16_t *wide = malloc((len + 1) * 2 * sizeof(uint16_t));
        size_t units = utf8_to_utf16(text, len, wide, (len + 1) * 2);
        fwrite("\xFF\xFE", 1, 2, f);
        fwrite(wide, 2, units, f);
        free(wide);
    } else {
        fwrite(text, 1, len, f);
    }
    free(text);
    return fclose(f) == 0;
}

static void ini_free(ini_t *ini)
{
    for (size_t i = 0; i < ini->count; i++) free(ini->lines[i]);
    free(ini->lines);
}

/* The section's name when the line is a section header, else NULL (in a static buffer). */
static const char *header_of(const char *line)
{
    static __thread char name[1024];
    snprintf(name, sizeof name, "%s", line);
    char *t = trim(name);
    size_t n = strlen(t);
    if (n < 2 || t[0] != '[') return NULL;
    char *close = strrchr(t, ']');
    if (!close) return NULL;
    *close = 0;
    return trim(t + 1);
}

/* Splits "key=value"; returns 0 for lines that are no entries (comments, blanks, headers). */
static int entry_of(const char *line, char *key, size_t keyroom, const char **value)
{
    const char *eq = strchr(line, '=');
    const char *s = line;
    while (*s == ' ' || *s == '\t') s++;
    if (!eq || *s == ';' || *s == '[') return 0;
    size_t n = (size_t)(eq - s) < keyroom - 1 ? (size_t)(eq - s) : keyroom - 1;
    memcpy(key, s, n);
    key[n] = 0;
    char *k = trim(key);
    memmove(key, k, strlen(k) + 1);
    *value = eq + 1;
    return 1;
}

/* Index of the section header, or -1. */
static long find_section(ini_t *ini, const char *section)
{
    for (size_t i = 0; i < ini->count; i++) {
        const char *h = header_of(ini->lines[i]);
        if (h && strcasecmp(h, section) == 0) return (long)i;
    }
    return -1;
}

/* One past the section's last line. */
static size_t section_end(ini_t *ini, long header)
{
    size_t i = (size_t)header + 1;
    while (i < ini->count && !header_of(ini->lines[i])) i++;
    return i;
}

static long find_key(ini_t *ini, long header, const char *key, const char **value)
{
    char name[1024];
    size_t end = section_end(ini, header);
    for (size_t i = (size_t)header + 1; i < end; i++)
        if (entry_of(ini->lines[i], name, sizeof name, value) && strcasecmp(name, key) == 0) return (long)i;
    return -1;
}

/* Copies a list of NUL-terminated items into the caller's buffer as Windows does: each item
 * ends in NUL, the list in another NUL; when it does not fit, the count is size - 2. */
typedef struct { char *data; size_t len; } list_t;

static void list_add(list_t *l, const char *item)
{
    size_t n = strlen(item);
    l->data = realloc(l->data, l->len + n + 1);
    memcpy(l->data + l->len, item, n + 1);
    l->len += n + 1;
}

static int list_copy(list_t *l, char *buf, int size)
{
    if (!buf || size <= 0) return 0;
    if (size == 1) { buf[0] = 0; return 0; }
    if (l->len + 1 <= (size_t)size) {
        if (l->len) memcpy(buf, l->data, l->len);
        buf[l->len] = 0;
        if (l->len == 0) buf[1 < size ? 1 : 0] = 0;
        return (int)utf8_chars(l->data ? l->data : "", l->len);
    }
    memcpy(buf, l->data, size - 2);
    buf[size - 2] = buf[size - 1] = 0;
    return size - 2;
}

static int list_copy_wide(list_t *l, uint16_t *buf, int size)
{
    if (!buf || size <= 0) return 0;
    uint16_t *wide = malloc((l->len + 1) * 2 * sizeof(uint16_t));
    size_t units = utf8_to_utf16(l->data ? l->data : "", l->len, wide, (l->len + 1) * 2);
    int count;
    if (units + 1 <= (size_t)size) {
        memcpy(buf, wide, units * 2);
        buf[units] = 0;
        if (units == 0 && size > 1) buf[1] = 0;
        count = (int)units;
    } else {
        memcpy(buf, wide, (size - 2) * 2);
        buf[size - 2] = buf[size - 1] = 0;
        count = size - 2;
    }
    free(wide);
    return count;
}

typedef enum { SECTION_NAMES, KEY_NAMES, SECTION_LINES } list_kind;

/* Reads the file and lists its section names, or a section's key names or lines. */
static list_t read_list(const char *path, list_kind kind, const char *section)
{
    ini_t ini;
    list_t l = { 0 };
    pthread_mutex_lock(&ini_lock);
    ini_load(path, &ini);
    long header = kind == SECTION_NAMES || !section ? -1 : find_section(&ini, section);
    size_t end = header >= 0 ? section_end(&ini, header) : 0;
    if (kind == SECTION_NAMES) {
        for (size_t i = 0; i < ini.count; i++) {
            const char *h = header_of(ini.lines[i]);
            if (h) list_add(&l, h);
        }
    }
    for (size_t i = (size_t)header + 1; header >= 0 && i < end; i++) {
        char name[1024]; const char *value;
        if (kind == KEY_NAMES) {
            if (entry_of(ini.lines[i], name, sizeof name, &value)) list_add(&l, name);
        } else {
            char *copy = strdup(ini.lines[i]);
            char *t = trim(copy);
            if (*t && *t != ';') list_add(&l, t);
            free(copy);
        }
    }
    ini_free(&ini);
    pthread_mutex_unlock(&ini_lock);
    return l;
}

static int profile_string(const char *section, const char *key, const char *deflt, char *buf, int size, const char *path)
{
    if (!buf || size <= 0) return 0;
    if (!section || !key) {
        list_t l = read_list(path, section ? KEY_NAMES : SECTION_NAMES, section);
        int n = list_copy(&l, buf, size);
        free(l.data);
        return n;
    }
    ini_t ini;
    const char *value = NULL;
    char *text;
    pthread_mutex_lock(&ini_lock);
    ini_load(path, &ini);
    long header = find_section(&ini, section);
    if (header >= 0 && find_key(&ini, header, key, &value) >= 0) {
        text = strdup(value);
        char *t = trim(text);
        size_t n = strlen(t);
        if (n >= 2 && (t[0] == '"' || t[0] == '\'') && t[n - 1] == t[0]) { t[n - 1] = 0; t++; }
        memmove(text, t, strlen(t) + 1);
    } else {
        text = strdup(deflt ? deflt : "");
        trim(text);
    }
    ini_free(&ini);
    pthread_mutex_unlock(&ini_lock);
    size_t n = strlen(text);
    if (n > (size_t)size - 1) {
        n = size - 1;
        while (n > 0 && ((unsigned char)text[n] & 0xC0) == 0x80) n--;
    }
    memcpy(buf, text, n);
    buf[n] = 0;
    int result = (int)utf8_chars(text, n);
    free(text);
    return result;
}

static int profile_write(const char *section, const char *key, const char *value, const char *path)
{
    if (!section) return 1; /* a flush: files are always written at once */
    if (!path) return 0;
    ini_t ini;
    pthread_mutex_lock(&ini_lock);
    ini_load(path, &ini);
    long header = find_section(&ini, section);
    if (!key) {
        if (header >= 0) {
            size_t end = section_end(&ini, header);
            for (size_t i = end; i > (size_t)header; i--) ini_remove(&ini, i - 1);
        }
    } else {
        const char *old;
        long at = header >= 0 ? find_key(&ini, header, key, &old) : -1;
        if (!value) {
            if (at >= 0) ini_remove(&ini, at);
        } else {
            char *line = malloc(strlen(key) + strlen(value) + 2);
            sprintf(line, "%s=%s", key, value);
            if (at >= 0) { free(ini.lines[at]); ini.lines[at] = line; line = NULL; }
            else {
                if (header < 0) {
                    char *h = malloc(strlen(section) + 3);
                    sprintf(h, "[%s]", section);
                    ini_add(&ini, ini.count, h);
                    free(h);
                    header = (long)ini.count - 1;
                }
                size_t end = section_end(&ini, header);
                while (end > (size_t)header + 1 && *trim(ini.lines[end - 1]) == 0) end--;
                ini_add(&ini, end, line);
            }
            free(line);
        }
    }
    int ok = ini_save(path, &ini);
    ini_free(&ini);
    pthread_mutex_unlock(&ini_lock);
    return ok;
}

int GetPrivateProfileStringA(char *section, char *key, char *deflt, char *buf, int size, char *path)
{
    int n = profile_string(section, key, deflt, buf, size, path);
    settle(section); settle(key); settle(deflt); settle(path);
    return n;
}

int GetPrivateProfileStringW(char *section, char *key, char *deflt, char *buf, int size, char *path)
{
    return GetPrivateProfileStringA(section, key, deflt, buf, size, path);
}

int WritePrivateProfileStringA(char *section, char *key, char *value, char *path)
{
    int ok = profile_write(section, key, value, path);
    settle(section); settle(key); settle(value); settle(path);
    return ok;
}

int WritePrivateProfileStringW(char *section, char *key, char *value, char *path)
{
    return WritePrivateProfileStringA(section, key, value, path);
}

int GetPrivateProfileSectionNamesA(char *buf, int size, char *path)
{
    int n = profile_string(NULL, NULL, NULL, buf, size, path);
    settle(path);
    return n;
}

int GetPrivateProfileSectionA(char *section, char *buf, int size, char *path)
{
    list_t l = section ? read_list(path, SECTION_LINES, section) : (list_t){ 0 };
    int n = list_copy(&l, buf, size);
    free(l.data);
    settle(section); settle(path);
    return n;
}

/* The callers' Byte() buffers hold size bytes, not size characters, so at most size / 2
 * characters are written. */
int GetPrivateProfileSectionW(char *section, uint16_t *buf, int size, char *path)
{
    list_t l = section ? read_list(path, SECTION_LINES, section) : (list_t){ 0 };
    int n = list_copy_wide(&l, buf, size / 2);
    free(l.data);
    settle(section); settle(path);
    return n;
}

/* ---------- handles: named mutexes and named shared memory ---------- */

#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 0x102
#define WAIT_FAILED 0xFFFFFFFF
#define INFINITE 0xFFFFFFFF
#define FILE_MAP_WRITE 2
#define MAX_HANDLES 4096
#define HANDLE_BASE 0x1000

typedef struct mutex_s {
    char path[512];
    int fd;
    int busy;
    pthread_t owner;
    int count;
    int refs;
    struct mutex_s *next;
} mutex_t;

typedef struct {
    int kind; /* 0 free, 1 mutex, 2 mapping */
    mutex_t *mutex;
    int fd;
    int creator;
    char path[512];
} handle_t;

typedef struct view_s { void *addr; size_t len; struct view_s *next; } view_t;

static handle_t handles[MAX_HANDLES];
static mutex_t *mutexes;
static view_t *views;
static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t mutex_changed = PTHREAD_COND_INITIALIZER;

/* Named objects live as files in one folder per user, so other processes find them. */
static void object_path(char *out, size_t room, const char *kind, const char *name)
{
    char dir[256];
    snprintf(dir, sizeof dir, "/dev/shm/kernel32-stand-in-%u", (unsigned)getuid());
    if (access("/dev/shm", W_OK) != 0) snprintf(dir, sizeof dir, "/tmp/kernel32-stand-in-%u", (unsigned)getuid());
    mkdir(dir, 0700);
    int n = snprintf(out, room, "%s/%s-", dir, kind);
    for (const char *p = name ? name : ""; *p && n < (int)room - 1; p++) out[n++] = (*p == '/' || *p == '\\') ? '_' : *p;
    out[n] = 0;
}

static int new_handle(void)
{
    for (int i = 0; i < MAX_HANDLES; i++) if (handles[i].kind == 0) return i;
    return -1;
}

static handle_t *get_handle(intptr_t h)
{
    intptr_t i = h - HANDLE_BASE;
    if (i < 0 || i >= MAX_HANDLES || handles[i].kind == 0) return NULL;
    return &handles[i];
}

static int open_mutex(const char *name, int create)
{
    char path[512];
    object_path(path, sizeof path, "mutex", name);
    pthread_mutex_lock(&table_lock);
    mutex_t *m = mutexes;
    while (m && strcmp(m->path, path) != 0) m = m->next;
    if (!m) {
        int fd = open(path, create ? O_RDWR | O_CREAT : O_RDWR, 0600);
        if (fd < 0) { pthread_mutex_unlock(&table_lock); errno = 2; return 0; }
        m = calloc(1, sizeof *m);
        snprintf(m->path, sizeof m->path, "%s", path);
        m->fd = fd;
        m->next = mutexes;
        mutexes = m;
    }
    int i = new_handle();
    if (i < 0) { pthread_mutex_unlock(&table_lock); return 0; }
    m->refs++;
    handles[i].kind = 1;
    handles[i].mutex = m;
    pthread_mutex_unlock(&table_lock);
    return HANDLE_BASE + i;
}

int CreateMutexA(void *attributes, int initial_owner, const char *name)
{
    (void)attributes;
    int h = open_mutex(name, 1);
    if (h && initial_owner) {
        extern int WaitForSingleObject(int, int);
        WaitForSingleObject(h, (int)INFINITE);
    }
    return h;
}

int OpenMutexA(int access, int inherit, const char *name)
{
    (void)access; (void)inherit;
    return open_mutex(name, 0);
}

/* A mutex is owned per thread and may be taken again by its owner; other threads of this
 * process wait on the table, other processes on the file lock. */
int WaitForSingleObject(int h, int ms)
{
    struct timespec deadline;
    clock_gettime(CLOCK_REALTIME, &deadline);
    if ((unsigned)ms != INFINITE) {
        deadline.tv_sec += ms / 1000;
        deadline.tv_nsec += (long)(ms % 1000) * 1000000L;
        if (deadline.tv_nsec >= 1000000000L) { deadline.tv_sec++; deadline.tv_nsec -= 1000000000L; }
    }
    pthread_mutex_lock(&table_lock);
    handle_t *handle = get_handle(h);
    if (!handle || handle->kind != 1) { pthread_mutex_unlock(&table_lock); return (int)WAIT_FAILED; }
    mutex_t *m = handle->mutex;
    pthread_t self = pthread_self();
    if (m->busy && pthread_equal(m->owner, self)) { m->count++; pthread_mutex_unlock(&table_lock); return WAIT_OBJECT_0; }
    while (m->busy) {
        if ((unsigned)ms == INFINITE) pthread_cond_wait(&mutex_changed, &table_lock);
        else if (pthread_cond_timedwait(&mutex_changed, &table_lock, &deadline) == ETIMEDOUT) { pthread_mutex_unlock(&table_lock); return WAIT_TIMEOUT; }
    }
    m->busy = 1;
    m->owner = self;
    m->count = 1;
    pthread_mutex_unlock(&table_lock);
    while (flock(m->fd, LOCK_EX | LOCK_NB) != 0) {
        struct timespec now;
        clock_gettime(CLOCK_REALTIME, &now);
        if ((unsigned)ms != INFINITE && (now.tv_sec > deadline.tv_sec || (now.tv_sec == deadline.tv_sec && now.tv_nsec >= deadline.tv_nsec))) {
            pthread_mutex_lock(&table_lock);
            m->busy = 0; m->count = 0;
            pthread_cond_broadcast(&mutex_changed);
            pthread_mutex_unlock(&table_lock);
            return WAIT_TIMEOUT;
        }
        usleep(2000);
    }
    return WAIT_OBJECT_0;
}

int ReleaseMutex(int h)
{
    pthread_mutex_lock(&table_lock);
    handle_t *handle = get_handle(h);
    if (!handle || handle->kind != 1 || !handle->mutex->busy || !pthread_equal(handle->mutex->owner, pthread_self())) {
        pthread_mutex_unlock(&table_lock);
        errno = 288; /* ERROR_NOT_OWNER */
        return 0;
    }
    mutex_t *m = handle->mutex;
    if (--m->count == 0) {
        flock(m->fd, LOCK_UN);
        m->busy = 0;
        pthread_cond_broadcast(&mutex_changed);
    }
    pthread_mutex_unlock(&table_lock);
    return 1;
}

/* A handle to an open mapping file; the creator's handle removes the file when it is closed. */
static int mapping_handle(int fd, int creator, const char *path)
{
    pthread_mutex_lock(&table_lock);
    int i = new_handle();
    if (i < 0) { pthread_mutex_unlock(&table_lock); close(fd); return 0; }
    handles[i].kind = 2;
    handles[i].fd = fd;
    handles[i].creator = creator;
    snprintf(handles[i].path, sizeof handles[i].path, "%s", path);
    pthread_mutex_unlock(&table_lock);
    return HANDLE_BASE + i;
}

int CreateFileMappingA(intptr_t file, void *attributes, int protect, int size_high, int size_low, const char *name)
{
    (void)file; (void)attributes; (void)protect;
    char path[512];
    object_path(path, sizeof path, "mapping", name);
    int fd = open(path, O_RDWR | O_CREAT, 0600);
    if (fd < 0) return 0;
    off_t size = ((off_t)(unsigned)size_high << 32) | (unsigned)size_low;
    struct stat st;
    if (fstat(fd, &st) == 0 && st.st_size < size && ftruncate(fd, size) != 0) { close(fd); return 0; }
    return mapping_handle(fd, 1, path);
}

int OpenFileMappingA(int access, int inherit, const char *name)
{
    (void)inherit;
    char path[512];
    object_path(path, sizeof path, "mapping", name);
    int fd = open(path, (access & FILE_MAP_WRITE) ? O_RDWR : O_RDONLY);
    if (fd < 0) { errno = 2; return 0; }
    return mapping_handle(fd, 0, path);
}

/* Views are placed in the low 2 GB: the callers keep their addresses in 32-bit numbers. */
void *MapViewOfFile(int h, int access, int offset_high, int offset_low, int bytes)
{
    pthread_mutex_lock(&table_lock);
    handle_t *handle = get_handle(h);
    int fd = handle && handle->kind == 2 ? handle->fd : -1;
    pthread_mutex_unlock(&table_lock);
    if (fd < 0) { errno = 6; return NULL; }
    struct stat st;
    off_t offset = ((off_t)(unsigned)offset_high << 32) | (unsigned)offset_low;
    size_t len = bytes > 0 ? (size_t)bytes : (fstat(fd, &st) == 0 ? (size_t)(st.st_size - offset) : 0);
    if (len == 0) { errno = 8; return NULL; }
    int prot = (access & FILE_MAP_WRITE) || access == 0xF001F ? PROT_READ | PROT_WRITE : PROT_READ;
    void *addr = mmap(NULL, len, prot, MAP_SHARED | MAP_32BIT, fd, offset);
    if (addr == MAP_FAILED) return NULL;
    view_t *v = malloc(sizeof *v);
    v->addr = addr; v->len = len;
    pthread_mutex_lock(&table_lock);
    v->next = views; views = v;
    pthread_mutex_unlock(&table_lock);
    return addr;
}

int UnmapViewOfFile(void *addr)
{
    pthread_mutex_lock(&table_lock);
    for (view_t **p = &views; *p; p = &(*p)->next) {
        if ((*p)->addr == addr) {
            view_t *v = *p;
            *p = v->next;
            pthread_mutex_unlock(&table_lock);
            munmap(v->addr, v->len);
            free(v);
            return 1;
        }
    }
    pthread_mutex_unlock(&table_lock);
    return 0;
}

/* Closing the handle that made a mapping ends it: later opens no longer find it. */
int CloseHandle(intptr_t h)
{
    pthread_mutex_lock(&table_lock);
    handle_t *handle = get_handle(h);
    if (!handle) { pthread_mutex_unlock(&table_lock); errno = 6; return 0; }
    if (handle->kind == 1) {
        handle->mutex->refs--;
    } else if (handle->kind == 2) {
        close(handle->fd);
        if (handle->creator) unlink(handle->path);
    }
    memset(handle, 0, sizeof *handle);
    pthread_mutex_unlock(&table_lock);
    return 1;
}

int FormatMessage(int flags, void *source, int id, int language, char *buf, int size, void *args)
{
    (void)flags; (void)source; (void)language; (void)args;
    if (!buf || size <= 0) return 0;
    const char *text = id == 0 ? "The operation completed successfully." : strerror(id);
    int n = snprintf(buf, size, "%s", text);
    return n < size ? n : size - 1;
}

/* ---------- advapi32 ---------- */

int InitializeSecurityDescriptor(unsigned char *descriptor, int revision)
{
    if (!descriptor || revision != 1) return 0;
    descriptor[0] = (unsigned char)revision;
    return 1;
}

int SetSecurityDescriptorDacl(unsigned char *descriptor, int present, void *dacl, int defaulted)
{
    (void)present; (void)dacl; (void)defaulted;
    return descriptor != NULL;
}
