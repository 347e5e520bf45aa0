/*
 * Stand-in for the two Windows kernel32 INI profile functions that Qualevia.Common.IniFile imports
 * (GetPrivateProfileStringW, WritePrivateProfileStringW), built as libkernel32.so so that Mono finds
 * it for "kernel32" beside the program on Linux. Strings come as UTF-16 (Mono's CharSet.Unicode);
 * the INI file is kept as UTF-8 text, "[Section]" lines followed by "Key=Value" lines, with section
 * and key names compared without regard to case.
 * Build: gcc -shared -fPIC -o libkernel32.so kernel32.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef unsigned short wchar16;

/* UTF-16 to a new UTF-8 string, NULL for NULL. */
static char *to_utf8(const wchar16 *s)
{
    size_t n = 0, o = 0;
    char *r;
    if (!s)
        return NULL;
    while (s[n])
        n++;
    r = malloc(n * 3 + 1);
    for (size_t i = 0; i < n; i++) {
        unsigned long c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80)
            r[o++] = (char)c;
        else if (c < 0x800) {
            r[o++] = (char)(0xC0 | c >> 6);
            r[o++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            r[o++] = (char)(0xE0 | c >> 12);
            r[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            r[o++] = (char)(0x80 | (c & 0x3F));
        } else {
            r[o++] = (char)(0xF0 | c >> 18);
            r[o++] = (char)(0x80 | ((c >> 12) & 0x3F));
            r[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            r[o++] = (char)(0x80 | (c & 0x3F));
        }
    }
    r[o] = 0;
    return r;
}

/* UTF-8 into at most size UTF-16 units with the terminator; returns the units copied before it. */
static int from_utf8(const char *s, wchar16 *out, int size)
{
    int o = 0;
    const unsigned char *p = (const unsigned char *)s;
    if (size <= 0)
        return 0;
    while (*p) {
        unsigned long c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more)
            c &= 0x3F >> more;
        while (more-- && (*p & 0xC0) == 0x80)
            c = (c << 6) | (*p++ & 0x3F);
        if (c >= 0x10000) {
            if (o + 2 > size - 1)
                break;
            c -= 0x10000;
            out[o++] = (wchar16)(0xD800 + (c >> 10));
            out[o++] = (wchar16)(0xDC00 + (c & 0x3FF));
        } else {
            if (o + 1 > size - 1)
                break;
            out[o++] = (wchar16)c;
        }
    }
    out[o] = 0;
    return o;
}

/* The trimmed text from s to e, copied into a new string. */
static char *trimmed(const char *s, const char *e)
{
    char *r;
    while (s < e && isspace((unsigned char)*s))
        s++;
    while (e > s && isspace((unsigned char)e[-1]))
        e--;
    r = malloc(e - s + 1);
    memcpy(r, s, e - s);
    r[e - s] = 0;
    return r;
}

typedef struct {
    char **line;
    int count;
} ini_t;

static void ini_read(ini_t *ini, const char *path)
{
    FILE *f = fopen(path, "rb");
    char *buf = NULL, *p;
    long len = 0;
    ini->line = NULL;
    ini->count = 0;
    if (!f)
        return;
    fseek(f, 0, SEEK_END);
    len = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(len + 1);
    len = (long)fread(buf, 1, len, f);
    buf[len] = 0;
    fclose(f);
    p = buf;
    if (len >= 3 && memcmp(p, "\xEF\xBB\xBF", 3) == 0)
        p += 3;
    while (*p) {
        char *e = strchr(p, '\n');
        size_t n = e ? (size_t)(e - p) : strlen(p);
        char *l = malloc(n + 1);
        memcpy(l, p, n);
        l[n] = 0;
        if (n && l[n - 1] == '\r')
            l[n - 1] = 0;
        ini->line = realloc(ini->line, sizeof(char *) * (ini->count + 1));
        ini->line[ini->count++] = l;
        p += n + (e ? 1 : 0);
    }
    free(buf);
}

static int ini_write(ini_t *ini, const char *path)
{
    FILE *f = fopen(path, "wb");
    if (!f)
        return 0;
    for (int i = 0; i < ini->count; i++)
        fprintf(f, "%s\n", ini->line[i]);
    return fclose(f) == 0;
}

static void ini_free(ini_t *ini)
{
    for (int i = 0; i < ini->count; i++)
        free(ini->line[i]);
    free(ini->line);
}

/* The section's name when line i is a "[name]" line, else NULL. */
static char *section_name(ini_t *ini, int i)
{
    const char *s = ini->line[i], *e;
    while (isspace((unsigned char)*s))
        s++;
    if (*s != '[' || !(e = strchr(s, ']')))
        return NULL;
    return trimmed(s + 1, e);
}

static int find_section(ini_t *ini, const char *section)
{
    for (int i = 0; i < ini->count; i++) {
        char *n = section_name(ini, i);
        int same = n && strcasecmp(n, section) == 0;
        free(n);
        if (same)
            return i;
    }
    return -1;
}

/* The index of the line after the section starting at line sec. */
static int section_end(ini_t *ini, int sec)
{
    for (int i = sec + 1; i < ini->count; i++) {
        char *n = section_name(ini, i);
        if (n) {
            free(n);
            return i;
        }
    }
    return ini->count;
}

static int find_key(ini_t *ini, int sec, const char *key)
{
    int end = section_end(ini, sec);
    for (int i = sec + 1; i < end; i++) {
        char *eq = strchr(ini->line[i], '='), *k;
        int same;
        if (!eq || ini->line[i][0] == ';')
            continue;
        k = trimmed(ini->line[i], eq);
        same = strcasecmp(k, key) == 0;
        free(k);
        if (same)
            return i;
    }
    return -1;
}

static void remove_lines(ini_t *ini, int from, int to)
{
    for (int i = from; i < to; i++)
        free(ini->line[i]);
    memmove(ini->line + from, ini->line + to, sizeof(char *) * (ini->count - to));
    ini->count -= to - from;
}

static void insert_line(ini_t *ini, int at, char *l)
{
    ini->line = realloc(ini->line, sizeof(char *) * (ini->count + 1));
    memmove(ini->line + at + 1, ini->line + at, sizeof(char *) * (ini->count - at));
    ini->line[at] = l;
    ini->count++;
}

static char *key_line(const char *key, const char *value)
{
    char *l = malloc(strlen(key) + strlen(value) + 2);
    sprintf(l, "%s=%s", key, value);
    return l;
}

/* Copies the value of key in section (or def when absent) into ret, at most size characters with
 * the terminator, and returns how many characters were copied before the terminator. */
int GetPrivateProfileStringW(const wchar16 *section, const wchar16 *key, const wchar16 *def,
                             wchar16 *ret, int size, const wchar16 *file)
{
    char *s = to_utf8(section), *k = to_utf8(key), *d = to_utf8(def), *f = to_utf8(file);
    char *value = NULL;
    int n, sec, at;
    ini_t ini;
    ini_read(&ini, f);
    if (s && k && (sec = find_section(&ini, s)) >= 0 && (at = find_key(&ini, sec, k)) >= 0)
        value = trimmed(strchr(ini.line[at], '=') + 1, ini.line[at] + strlen(ini.line[at]));
    n = from_utf8(value ? value : d ? d : "", ret, size);
    free(value);
    ini_free(&ini);
    free(s);
    free(k);
    free(d);
    free(f);
    return n;
}

/* Writes value under key in section, creating the section or file as needed; a NULL key deletes
 * the section and a NULL value deletes the key. Returns nonzero on success (long, as IniFile
 * declares it). */
long WritePrivateProfileStringW(const wchar16 *section, const wchar16 *key, const wchar16 *value,
                                const wchar16 *file)
{
    char *s = to_utf8(section), *k = to_utf8(key), *v = to_utf8(value), *f = to_utf8(file);
    long ok = 0;
    int sec, at;
    ini_t ini;
    if (s && f) {
        ini_read(&ini, f);
        sec = find_section(&ini, s);
        if (!k) {
            if (sec >= 0)
                remove_lines(&ini, sec, section_end(&ini, sec));
        } else if (sec >= 0 && (at = find_key(&ini, sec, k)) >= 0) {
            if (!v)
                remove_lines(&ini, at, at + 1);
            else {
                free(ini.line[at]);
                ini.line[at] = key_line(k, v);
            }
        } else if (v) {
            if (sec < 0) {
                char *h = malloc(strlen(s) + 3);
                sprintf(h, "[%s]", s);
                insert_line(&ini, ini.count, h);
                sec = ini.count - 1;
            }
            insert_line(&ini, section_end(&ini, sec), key_line(k, v));
        }
        ok = ini_write(&ini, f);
        ini_free(&ini);
    }
    free(s);
    free(k);
    free(v);
    free(f);
    return ok;
}
