/*
 * Stand-in for two functions of Windows' kernel32.dll: GetPrivateProfileString and
 * WritePrivateProfileString, which ValreTro's DradaNiaIniSettings calls through DllImport.
 * It is the one piece of this project not written in Visual Basic: a DllImport reaches only
 * native code, and Windows DLLs can't be had here. ValreTro.dll.config maps kernel32.dll to the
 * libkernel32.so that the build makes of this file with gcc.
 *
 * Kept from Win32: section and key are matched without regard to case, values are trimmed, the
 * default is copied when there is no value, the number of characters copied is returned, and
 * writing creates the file, the section or the key as needed, or replaces the value.
 * Mono hands strings over as UTF-8; backslashes in paths are taken as folder separators.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *name)
{
    char *p = strdup(name), *c;
    for (c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s))
        s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = '\0';
    return s;
}

/* Reads the whole file into an array of lines; returns the count, or -1 when it can't be read. */
static int read_lines(const char *path, char ***lines)
{
    FILE *f = fopen(path, "r");
    char buf[4096];
    int n = 0, cap = 16;
    if (!f)
        return -1;
    *lines = malloc(cap * sizeof(char *));
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = '\0';
        if (n == cap)
            *lines = realloc(*lines, (cap *= 2) * sizeof(char *));
        (*lines)[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void free_lines(char **lines, int n)
{
    while (n > 0)
        free(lines[--n]);
    free(lines);
}

/* Section name of a "[name]" line, trimmed, written into out; 0 when the line is no header. */
static int section_of(const char *line, char *out, size_t size)
{
    const char *s = line, *e;
    while (isspace((unsigned char)*s))
        s++;
    if (*s != '[' || !(e = strchr(s, ']')))
        return 0;
    snprintf(out, size, "%.*s", (int)(e - s - 1), s + 1);
    strcpy(out, trim(out));
    return 1;
}

/* Whether the line is "key=value" for the given key; the value's start goes into *value. */
static int key_matches(const char *line, const char *key, const char **value)
{
    char name[1024];
    const char *eq = strchr(line, '=');
    if (!eq || (size_t)(eq - line) >= sizeof name)
        return 0;
    snprintf(name, sizeof name, "%.*s", (int)(eq - line), line);
    if (strcasecmp(trim(name), key) != 0)
        return 0;
    *value = eq + 1;
    return 1;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def, char *ret, int size,
                            const char *file)
{
    char **lines = NULL, sec[1024], *found = NULL, *value;
    char *path = unix_path(file);
    int n = read_lines(path, &lines), i, in = 0, len;
    const char *v;
    for (i = 0; i < n && !found; i++) {
        if (section_of(lines[i], sec, sizeof sec))
            in = strcasecmp(sec, app) == 0;
        else if (in && key_matches(lines[i], key, &v))
            found = strdup(v);
    }
    value = found ? trim(found) : trim(strcpy(malloc(strlen(def ? def : "") + 1), def ? def : ""));
    if (size <= 0) {
        len = 0;
    } else {
        len = (int)strlen(value) < size - 1 ? (int)strlen(value) : size - 1;
        memcpy(ret, value, len);
        ret[len] = '\0';
    }
    free(found ? found : value);
    if (n >= 0)
        free_lines(lines, n);
    free(path);
    return len;
}

int WritePrivateProfileString(const char *app, const char *key, const char *str, const char *file)
{
    char **lines = NULL, sec[1024];
    char *path = unix_path(file);
    int n = read_lines(path, &lines), i, in = 0, sec_end = -1, key_at = -1;
    const char *v;
    FILE *f;
    if (n < 0)
        n = 0;
    for (i = 0; i < n && key_at < 0; i++) {
        if (section_of(lines[i], sec, sizeof sec)) {
            in = strcasecmp(sec, app) == 0;
            if (in)
                sec_end = i + 1;
        } else if (in) {
            if (key_matches(lines[i], key, &v))
                key_at = i;
            else if (*trim(lines[i]))
                sec_end = i + 1;
        }
    }
    f = fopen(path, "w");
    free(path);
    if (!f) {
        free_lines(lines, n);
        return 0;
    }
    for (i = 0; i < n; i++) {
        if (i == key_at) {
            fprintf(f, "%s=%s\n", key, str);
            continue;
        }
        fprintf(f, "%s\n", lines[i]);
        if (key_at < 0 && i + 1 == sec_end)
            fprintf(f, "%s=%s\n", key, str);
    }
    if (sec_end < 0)
        fprintf(f, "[%s]\n%s=%s\n", app, key, str);
    fclose(f);
    free_lines(lines, n);
    return 1;
}
