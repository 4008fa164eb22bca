/* Stand-in for kernel32.dll's INI functions GetPrivateProfileStringA and
   WritePrivateProfileStringA, with Windows' INI rules: section and key names match ignoring
   case, values lose surrounding blanks and one pair of quotes, the default (trailing blanks cut)
   is given for a missing file, section or key, the result is cut to the buffer, a NULL section
   or key lists the names; a write creates the file, section or key, replaces a value, and a NULL
   key or value deletes the section or key. */
#include "winpath.h"
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **line; int count; int crlf; } ini_file;

static void ini_load(const char *path, ini_file *f)
{
    FILE *fp = fopen(path, "rb");
    char *data = NULL, *p, *start;
    long size;

    f->line = NULL; f->count = 0; f->crlf = 1;
    if (!fp) return;
    fseek(fp, 0, SEEK_END);
    size = ftell(fp);
    fseek(fp, 0, SEEK_SET);
    data = malloc(size + 1);
    size = (long)fread(data, 1, size, fp);
    data[size] = 0;
    fclose(fp);
    p = data;
    if ((unsigned char)p[0] == 0xEF && (unsigned char)p[1] == 0xBB && (unsigned char)p[2] == 0xBF) p += 3;
    f->crlf = strstr(p, "\r\n") != NULL || strchr(p, '\n') == NULL;
    while (*p) {
        size_t l;
        start = p;
        while (*p && *p != '\n') p++;
        l = p - start;
        if (l && start[l - 1] == '\r') l--;
        f->line = realloc(f->line, (f->count + 1) * sizeof(char *));
        f->line[f->count] = strndup(start, l);
        f->count++;
        if (*p) p++;
    }
    free(data);
}

static void ini_free(ini_file *f)
{
    int i;
    for (i = 0; i < f->count; i++) free(f->line[i]);
    free(f->line);
}

/* Copies the text between s and e with its blanks cut into out. */
static void trim_copy(const char *s, const char *e, char *out, size_t n)
{
    size_t l;
    while (s < e && isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) e--;
    l = (size_t)(e - s);
    if (l >= n) l = n - 1;
    memcpy(out, s, l);
    out[l] = 0;
}

/* The section name of a "[name]" line, or NULL. */
static int section_of(const char *line, char *name, size_t n)
{
    const char *s = line, *e;
    while (isspace((unsigned char)*s)) s++;
    if (*s != '[') return 0;
    e = strchr(s, ']');
    if (!e) return 0;
    trim_copy(s + 1, e, name, n);
    return 1;
}

/* The key of a "key=value" line; *value points after the '='. */
static int key_of(const char *line, char *key, size_t n, const char **value)
{
    const char *eq = strchr(line, '=');
    if (!eq) return 0;
    trim_copy(line, eq, key, n);
    *value = eq + 1;
    return 1;
}

/* Index of the section's header line, or -1; *end gets the line after its last entry. */
static int find_section(ini_file *f, const char *section, int *end)
{
    char name[1024];
    int i, j, last;
    for (i = 0; i < f->count; i++) {
        if (section_of(f->line[i], name, sizeof name) && strcasecmp(name, section) == 0) {
            last = i + 1;
            for (j = i + 1; j < f->count && !section_of(f->line[j], name, sizeof name); j++)
                if (f->line[j][strspn(f->line[j], " \t")] != 0) last = j + 1;
            *end = last;
            return i;
        }
    }
    return -1;
}

static int find_key(ini_file *f, int sec, int end, const char *keyname, const char **value)
{
    char key[1024];
    int i;
    for (i = sec + 1; i < end; i++)
        if (key_of(f->line[i], key, sizeof key, value) && strcasecmp(key, keyname) == 0) return i;
    return -1;
}

/* Copies a list of NUL-ended names into buf, ending with a second NUL, cut as Windows does. */
static unsigned list_add(char *buf, unsigned size, unsigned *used, const char *name, int *cut)
{
    size_t l = strlen(name);
    if (*cut || size < 2) return *used;
    if (*used + l + 2 > size) {
        l = size - 2 - *used;
        *cut = 1;
    }
    memcpy(buf + *used, name, l);
    *used += l;
    buf[(*used)++] = 0;
    buf[*used] = 0;
    return *used;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                  char *buf, unsigned size, const char *file)
{
    char path[4096], name[1024], value[65536];
    const char *v;
    ini_file f;
    unsigned used = 0;
    int cut = 0, i, sec, end;

    if (!buf || size == 0) return 0;
    buf[0] = 0;
    if (size > 1) buf[1] = 0;
    win_path(file, path, sizeof path);
    ini_load(path, &f);

    if (!app) {
        for (i = 0; i < f.count; i++)
            if (section_of(f.line[i], name, sizeof name)) list_add(buf, size, &used, name, &cut);
        ini_free(&f);
        return cut ? size - 2 : (used ? used : 0);
    }
    sec = find_section(&f, app, &end);
    if (!key) {
        if (sec >= 0)
            for (i = sec + 1; i < end; i++)
                if (key_of(f.line[i], name, sizeof name, &v)) list_add(buf, size, &used, name, &cut);
        ini_free(&f);
        return cut ? size - 2 : used;
    }
    if (sec >= 0 && find_key(&f, sec, end, key, &v) >= 0) {
        size_t l;
        trim_copy(v, v + strlen(v), value, sizeof value);
        l = strlen(value);
        if (l >= 2 && (value[0] == '"' || value[0] == '\'') && value[l - 1] == value[0]) {
            memmove(value, value + 1, l - 2);
            value[l - 2] = 0;
        }
    } else {
        const char *d = def ? def : "";
        size_t l = strlen(d);
        while (l && d[l - 1] == ' ') l--;
        if (l >= sizeof value) l = sizeof value - 1;
        memcpy(value, d, l);
        value[l] = 0;
    }
    ini_free(&f);
    strncpy(buf, value, size - 1);
    buf[size - 1] = 0;
    return (unsigned)strlen(buf);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    char path[4096], *newline = NULL;
    ini_file f;
    const char *v;
    int sec, end, k, i, remove_from = -1, remove_to = -1, insert_at = -1;
    FILE *fp;

    if (!app || !file) return 0;
    win_path(file, path, sizeof path);
    ini_load(path, &f);
    sec = find_section(&f, app, &end);

    if (!key) {                                     /* delete the section */
        if (sec >= 0) {
            remove_from = sec;
            for (remove_to = sec + 1; remove_to < f.count; remove_to++) {
                char n[1024];
                if (section_of(f.line[remove_to], n, sizeof n)) break;
            }
        }
    } else {
        k = sec >= 0 ? find_key(&f, sec, end, key, &v) : -1;
        if (!str) {                                 /* delete the key */
            if (k >= 0) { remove_from = k; remove_to = k + 1; }
        } else {
            newline = malloc(strlen(key) + strlen(str) + 2);
            sprintf(newline, "%s=%s", key, str);
            if (k >= 0) {                           /* keeps the key as the file spells it */
                char name[1024];
                key_of(f.line[k], name, sizeof name, &v);
                free(newline);
                newline = malloc(strlen(name) + strlen(str) + 2);
                sprintf(newline, "%s=%s", name, str);
                free(f.line[k]);
                f.line[k] = newline;
                newline = NULL;
            } else if (sec >= 0) {
                insert_at = end;
            } else {
                insert_at = f.count;
            }
        }
    }

    fp = fopen(path, "wb");
    if (!fp) {
        ini_free(&f);
        free(newline);
        return 0;
    }
    for (i = 0; i <= f.count; i++) {
        if (i == insert_at && newline) {
            if (sec < 0) fprintf(fp, "[%s]%s", app, f.crlf ? "\r\n" : "\n");
            fprintf(fp, "%s%s", newline, f.crlf ? "\r\n" : "\n");
        }
        if (i == f.count) break;
        if (i >= remove_from && i < remove_to) continue;
        fprintf(fp, "%s%s", f.line[i], f.crlf ? "\r\n" : "\n");
    }
    fclose(fp);
    ini_free(&f);
    free(newline);
    return 1;
}
