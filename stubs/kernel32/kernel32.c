/* STAND-IN for the Windows profile API of kernel32.dll (GetPrivateProfileIntW,
 * GetPrivateProfileStringW, WritePrivateProfileStringW), which Linux does not have.
 * Loaded with LD_PRELOAD so that Mono finds these functions for DllImport("kernel32.dll").
 * Strings come as UTF-16; backslashes in a path stand for '/'. Files are read and written as UTF-8. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef uint16_t WCHAR;

/* UTF-16 to a new UTF-8 string (NULL stays NULL). */
static char *to_utf8(const WCHAR *s)
{
    if (!s) return NULL;
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *p = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = 0xC0 | c >> 6; *p++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *p++ = 0xE0 | c >> 12; *p++ = 0x80 | (c >> 6 & 0x3F); *p++ = 0x80 | (c & 0x3F); }
        else { *p++ = 0xF0 | c >> 18; *p++ = 0x80 | (c >> 12 & 0x3F); *p++ = 0x80 | (c >> 6 & 0x3F); *p++ = 0x80 | (c & 0x3F); }
    }
    *p = 0;
    return out;
}

/* UTF-8 into at most size-1 UTF-16 units plus the terminator; returns the units copied. */
static int to_utf16(const char *s, WCHAR *out, int size)
{
    int n = 0;
    const unsigned char *p = (const unsigned char *)s;
    while (*p && n < size - 1) {
        uint32_t c = *p++;
        if (c >= 0xF0) { c = (c & 0x07) << 18 | (p[0] & 0x3F) << 12 | (p[1] & 0x3F) << 6 | (p[2] & 0x3F); p += 3; }
        else if (c >= 0xE0) { c = (c & 0x0F) << 12 | (p[0] & 0x3F) << 6 | (p[1] & 0x3F); p += 2; }
        else if (c >= 0xC0) { c = (c & 0x1F) << 6 | (p[0] & 0x3F); p += 1; }
        if (c >= 0x10000) {
            if (n + 2 > size - 1) break;
            c -= 0x10000;
            out[n++] = 0xD800 | c >> 10;
            c = 0xDC00 | (c & 0x3FF);
        }
        out[n++] = (WCHAR)c;
    }
    if (size > 0) out[n] = 0;
    return n;
}

static char *path_of(const WCHAR *file)
{
    char *path = to_utf8(file);
    for (char *p = path; p && *p; p++)
        if (*p == '\\') *p = '/';
    return path;
}

/* The file's lines, without their line ends; NULL when it can't be read. */
static char **read_lines(const char *path, int *count)
{
    FILE *f = fopen(path, "rb");
    *count = 0;
    if (!f) return NULL;
    char **lines = NULL, buf[4096];
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        lines = realloc(lines, (*count + 1) * sizeof *lines);
        lines[(*count)++] = strdup(buf);
    }
    fclose(f);
    return lines;
}

static void free_lines(char **lines, int count)
{
    for (int i = 0; i < count; i++) free(lines[i]);
    free(lines);
}

static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Is this line the header of section app? */
static int is_section(const char *line, const char *app)
{
    char *copy = strdup(line), *s = trim(copy), *end = strchr(s, ']');
    int found = s[0] == '[' && end && (*end = 0, strcasecmp(trim(s + 1), app) == 0);
    free(copy);
    return found;
}

/* Where key's value starts on this line, or NULL when the line holds another key. */
static const char *value_of(const char *line, const char *key)
{
    const char *eq = strchr(line, '=');
    if (!eq || line[strspn(line, " \t")] == ';' || line[strspn(line, " \t")] == '[') return NULL;
    size_t len = eq - line;
    char *name = strndup(line, len);
    int same = strcasecmp(trim(name), key) == 0;
    free(name);
    return same ? eq + 1 : NULL;
}

/* The key's line in section app: its index, or -1; *last gets the section's last line (-1: none). */
static int find_key(char **lines, int count, const char *app, const char *key, int *last)
{
    int in = 0;
    *last = -1;
    for (int i = 0; i < count; i++) {
        char *s = lines[i] + strspn(lines[i], " \t");
        if (*s == '[') { in = is_section(s, app); if (in) *last = i; continue; }
        if (!in) continue;
        if (*s) *last = i;
        if (value_of(lines[i], key)) return i;
    }
    return -1;
}

/* The value as a new string, or NULL when the file, section or key is missing. */
static char *lookup(const WCHAR *app, const WCHAR *key, const WCHAR *file)
{
    if (!app || !key || !file) return NULL;
    char *a = to_utf8(app), *k = to_utf8(key), *path = path_of(file), *value = NULL;
    int count, last;
    char **lines = read_lines(path, &count);
    int i = find_key(lines, count, trim(a), trim(k), &last);
    if (i >= 0) {
        char *copy = strdup(value_of(lines[i], trim(k)));
        value = strdup(trim(copy));
        free(copy);
    }
    free_lines(lines, count);
    free(a); free(k); free(path);
    return value;
}

int GetPrivateProfileStringW(const WCHAR *app, const WCHAR *key, const WCHAR *def,
                             WCHAR *ret, int size, const WCHAR *file)
{
    char *value = lookup(app, key, file);
    if (!value) value = def ? to_utf8(def) : strdup("");
    int n = to_utf16(value, ret, size);
    free(value);
    return n;
}

int GetPrivateProfileIntW(const WCHAR *app, const WCHAR *key, int def, const WCHAR *file)
{
    char *value = lookup(app, key, file);
    if (!value) return def;
    int n = (int)strtol(value, NULL, 10);
    free(value);
    return n;
}

int WritePrivateProfileStringW(const WCHAR *app, const WCHAR *key, const WCHAR *str, const WCHAR *file)
{
    if (!app || !key || !str || !file) return 0;
    char *a = to_utf8(app), *k = to_utf8(key), *v = to_utf8(str), *path = path_of(file);
    int count, last;
    char **lines = read_lines(path, &count);
    int i = find_key(lines, count, trim(a), trim(k), &last);
    FILE *f = fopen(path, "wb");
    if (f) {
        for (int j = 0; j < count; j++) {
            if (j == i) fprintf(f, "%s=%s\n", trim(k), v);
            else fprintf(f, "%s\n", lines[j]);
            if (i < 0 && j == last) fprintf(f, "%s=%s\n", trim(k), v);
        }
        if (last < 0) fprintf(f, "[%s]\n%s=%s\n", trim(a), trim(k), v);
        fclose(f);
    }
    free_lines(lines, count);
    free(a); free(k); free(v); free(path);
    return f != NULL;
}
