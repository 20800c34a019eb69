/* Stand-in for the Windows DLL functions that solbeZa declares (kernel32 GetLocalTime and the
 * private-profile INI functions, gdi32 DeleteObject), built by the build into libwin32stand.so
 * and mapped by the dllmap entries in solbeZa.dll.config. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/time.h>
#include <time.h>

typedef struct {
    short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

void GetLocalTime(SYSTEMTIME *st)
{
    struct timeval tv;
    struct tm tmv;
    gettimeofday(&tv, NULL);
    localtime_r(&tv.tv_sec, &tmv);
    st->wYear = (short)(tmv.tm_year + 1900);
    st->wMonth = (short)(tmv.tm_mon + 1);
    st->wDayOfWeek = (short)tmv.tm_wday;
    st->wDay = (short)tmv.tm_mday;
    st->wHour = (short)tmv.tm_hour;
    st->wMinute = (short)tmv.tm_min;
    st->wSecond = (short)tmv.tm_sec;
    st->wMilliseconds = (short)(tv.tv_usec / 1000);
}

/* gdi32: the tools declare it for GDI handles; nothing is held here. */
int DeleteObject(void *hObject)
{
    (void)hObject;
    return 1;
}

/* kernel32 private-profile (INI) functions. Every call reads the whole file, and a write writes it
 * back at once, so there is no cache and the flush form has nothing to do. Sections and keys are
 * matched ignoring case; values are read trimmed, and a single value without surrounding quotes.
 * The file name is the Windows path the caller gives; its backslashes are read as slashes. */

typedef struct {
    char **v;
    int n, cap;
} Lines;

/* The flush form passes 32-bit zeros for its pointers: only their low half is reliable. */
static int is_null(const void *p)
{
    return (uint32_t)(uintptr_t)p == 0;
}

static char *unix_path(const char *file)
{
    char *p = strdup(file), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static void add_line(Lines *ls, int at, const char *text, size_t len)
{
    char *s = malloc(len + 1);
    memcpy(s, text, len);
    s[len] = 0;
    if (ls->n == ls->cap) {
        ls->cap = ls->cap ? ls->cap * 2 : 16;
        ls->v = realloc(ls->v, ls->cap * sizeof(char *));
    }
    memmove(ls->v + at + 1, ls->v + at, (ls->n - at) * sizeof(char *));
    ls->v[at] = s;
    ls->n++;
}

static void remove_lines(Lines *ls, int from, int to)
{
    int i;
    for (i = from; i < to; i++) free(ls->v[i]);
    memmove(ls->v + from, ls->v + to, (ls->n - to) * sizeof(char *));
    ls->n -= to - from;
}

static void free_lines(Lines *ls)
{
    remove_lines(ls, 0, ls->n);
    free(ls->v);
}

/* Returns 0 when the file cannot be read (then ls is empty). */
static int load(const char *file, Lines *ls)
{
    char *path = unix_path(file), *buf;
    FILE *f = fopen(path, "rb");
    long size;
    size_t start = 0, i;
    memset(ls, 0, sizeof *ls);
    free(path);
    if (!f) return 0;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    if (size < 0) size = 0; /* not a plain file */
    buf = malloc(size + 1);
    size = (long)fread(buf, 1, size, f);
    fclose(f);
    for (i = 0; i < (size_t)size; i++) {
        if (buf[i] == '\n') {
            size_t end = i;
            if (end > start && buf[end - 1] == '\r') end--;
            add_line(ls, ls->n, buf + start, end - start);
            start = i + 1;
        }
    }
    if (start < (size_t)size) add_line(ls, ls->n, buf + start, size - start);
    free(buf);
    return 1;
}

static int save(const char *file, Lines *ls)
{
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    int i;
    free(path);
    if (!f) return 0;
    for (i = 0; i < ls->n; i++) fprintf(f, "%s\r\n", ls->v[i]);
    return fclose(f) == 0;
}

/* The text between start and end with blanks trimmed from both sides, as a new string. */
static char *trimmed(const char *start, const char *end)
{
    char *s;
    while (start < end && isspace((unsigned char)*start)) start++;
    while (end > start && isspace((unsigned char)end[-1])) end--;
    s = malloc(end - start + 1);
    memcpy(s, start, end - start);
    s[end - start] = 0;
    return s;
}

/* The section name when the line is a section header, else NULL. */
static char *header_name(const char *line)
{
    const char *close;
    while (isspace((unsigned char)*line)) line++;
    if (*line != '[') return NULL;
    close = strchr(line, ']');
    if (!close) close = line + strlen(line);
    return trimmed(line + 1, close);
}

/* The key of a key=value line, else NULL (comments, blanks, headers, lines with no '='). */
static char *key_of(const char *line)
{
    const char *eq = strchr(line, '=');
    const char *s = line;
    while (isspace((unsigned char)*s)) s++;
    if (!eq || *s == ';' || *s == '[') return NULL;
    return trimmed(line, eq);
}

static int find_section(Lines *ls, const char *section)
{
    int i;
    for (i = 0; i < ls->n; i++) {
        char *name = header_name(ls->v[i]);
        int same = name && strcasecmp(name, section) == 0;
        free(name);
        if (same) return i;
    }
    return -1;
}

static int section_end(Lines *ls, int header)
{
    int i;
    for (i = header + 1; i < ls->n; i++) {
        char *name = header_name(ls->v[i]);
        free(name);
        if (name) return i;
    }
    return ls->n;
}

static int find_key(Lines *ls, int header, const char *key)
{
    int i, end = section_end(ls, header);
    for (i = header + 1; i < end; i++) {
        char *k = key_of(ls->v[i]);
        int same = k && strcasecmp(k, key) == 0;
        free(k);
        if (same) return i;
    }
    return -1;
}

/* "key=value" as a new string. */
static char *key_value(const char *key, const char *value)
{
    char *s = malloc(strlen(key) + strlen(value) + 2);
    sprintf(s, "%s=%s", key, value);
    return s;
}

/* The value of a key=value line, trimmed, as a new string. */
static char *value_of(const char *line)
{
    const char *eq = strchr(line, '=');
    return trimmed(eq + 1, eq + 1 + strlen(eq + 1));
}

/* Adds a header "[section]" at the end of the file; returns its line. */
static int add_section(Lines *ls, const char *section)
{
    char *header = malloc(strlen(section) + 3);
    sprintf(header, "[%s]", section);
    add_line(ls, ls->n, header, strlen(header));
    free(header);
    return ls->n - 1;
}

/* Copies text into buf (size bytes), cut to fit; returns the characters copied. */
static unsigned copy_text(char *buf, unsigned size, const char *text)
{
    size_t len = strlen(text);
    if (size == 0) return 0;
    if (len > size - 1) len = size - 1;
    memcpy(buf, text, len);
    buf[len] = 0;
    return (unsigned)len;
}

/* Adds a name to a list "a\0b\0\0" in buf; returns 0 when it no longer fits. */
static int list_add(char *buf, unsigned size, unsigned *used, const char *name)
{
    size_t len = strlen(name);
    if (*used + len + 2 > size) return 0;
    memcpy(buf + *used, name, len + 1);
    *used += (unsigned)len + 1;
    buf[*used] = 0;
    return 1;
}

/* Ends a list: the count excludes the final null; a list cut short gives size - 2. */
static unsigned list_end(char *buf, unsigned size, unsigned used, int complete)
{
    if (size == 0) return 0;
    if (size == 1) { buf[0] = 0; return 0; }
    if (used == 0) { buf[0] = 0; buf[1] = 0; }
    if (!complete) {
        buf[size - 2] = 0;
        buf[size - 1] = 0;
        return size - 2;
    }
    return used;
}

unsigned GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                  char *buf, unsigned size, const char *file)
{
    Lines ls;
    int h, i, complete = 1;
    unsigned used = 0, n;
    load(file, &ls);
    if (section == NULL) {
        /* all section names */
        for (i = 0; i < ls.n && complete; i++) {
            char *name = header_name(ls.v[i]);
            if (name) complete = list_add(buf, size, &used, name);
            free(name);
        }
        free_lines(&ls);
        return list_end(buf, size, used, complete);
    }
    h = find_section(&ls, section);
    if (key == NULL) {
        /* all key names of the section */
        if (h >= 0) {
            int end = section_end(&ls, h);
            for (i = h + 1; i < end && complete; i++) {
                char *k = key_of(ls.v[i]);
                if (k) complete = list_add(buf, size, &used, k);
                free(k);
            }
        }
        free_lines(&ls);
        return list_end(buf, size, used, complete);
    }
    i = h >= 0 ? find_key(&ls, h, key) : -1;
    if (i >= 0) {
        char *value = value_of(ls.v[i]);
        size_t len = strlen(value);
        if (len >= 2 && (value[0] == '"' || value[0] == '\'') && value[len - 1] == value[0]) {
            value[len - 1] = 0;
            n = copy_text(buf, size, value + 1);
        } else {
            n = copy_text(buf, size, value);
        }
        free(value);
    } else {
        n = copy_text(buf, size, def ? def : "");
    }
    free_lines(&ls);
    return n;
}

unsigned GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char value[64];
    const char *p = value;
    long result = 0;
    int negative = 0;
    if (GetPrivateProfileStringA(section, key, "", value, sizeof value, file) == 0) return (unsigned)def;
    if (*p == '-' || *p == '+') negative = *p++ == '-';
    while (isdigit((unsigned char)*p)) result = result * 10 + (*p++ - '0');
    return (unsigned)(negative ? -result : result);
}

unsigned GetPrivateProfileSectionA(const char *section, char *buf, unsigned size, const char *file)
{
    Lines ls;
    int h, i, end, complete = 1;
    unsigned used = 0;
    load(file, &ls);
    h = find_section(&ls, section);
    if (h >= 0) {
        end = section_end(&ls, h);
        for (i = h + 1; i < end && complete; i++) {
            char *k = key_of(ls.v[i]);
            if (k) {
                /* key=value, each side trimmed */
                char *value = value_of(ls.v[i]);
                char *entry = key_value(k, value);
                complete = list_add(buf, size, &used, entry);
                free(entry);
                free(value);
                free(k);
            }
        }
    }
    free_lines(&ls);
    return list_end(buf, size, used, complete);
}

unsigned GetPrivateProfileSectionNamesA(char *buf, unsigned size, const char *file)
{
    return GetPrivateProfileStringA(NULL, NULL, NULL, buf, size, file);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    Lines ls;
    int h, i, ok;
    char *line;
    if (is_null(section) && is_null(key) && is_null(value))
        return 1; /* flush: every write already reached the file */
    if (is_null(section) || file == NULL) return 0;
    load(file, &ls);
    h = find_section(&ls, section);
    if (is_null(key)) {
        /* a null key deletes the section */
        if (h >= 0) remove_lines(&ls, h, section_end(&ls, h));
    } else {
        i = h >= 0 ? find_key(&ls, h, key) : -1;
        if (is_null(value)) {
            /* a null value deletes the key */
            if (i >= 0) remove_lines(&ls, i, i + 1);
        } else {
            if (i >= 0) {
                /* the key keeps its spelling in the file; only the value changes */
                char *k = key_of(ls.v[i]);
                free(ls.v[i]);
                ls.v[i] = key_value(k, value);
                free(k);
            } else {
                if (h < 0) h = add_section(&ls, section);
                /* after the section's last key, before any blank lines that end it */
                i = section_end(&ls, h);
                while (i > h + 1 && ls.v[i - 1][strspn(ls.v[i - 1], " \t")] == 0) i--;
                line = key_value(key, value);
                add_line(&ls, i, line, strlen(line));
                free(line);
            }
        }
    }
    ok = save(file, &ls);
    free_lines(&ls);
    return ok;
}

/* data is "key=value\0key=value\0\0"; it replaces the whole section, which is made if missing. */
int WritePrivateProfileSectionA(const char *section, const char *data, const char *file)
{
    Lines ls;
    int h, at, ok;
    const char *p;
    if (section == NULL || file == NULL) return 0;
    load(file, &ls);
    h = find_section(&ls, section);
    if (h < 0)
        h = add_section(&ls, section);
    else
        remove_lines(&ls, h + 1, section_end(&ls, h));
    at = h + 1;
    for (p = data; p && *p; p += strlen(p) + 1) add_line(&ls, at++, p, strlen(p));
    ok = save(file, &ls);
    free_lines(&ls);
    return ok;
}
