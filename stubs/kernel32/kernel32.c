/*
 * Stand-in for the two Windows kernel32 ini-file functions that FlowingIM declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA. Windows DLLs can't be had on
 * Linux; Mono maps "kernel32" to this library through FlowingIM.exe.config (dllmap).
 * Win32 semantics for a named section and key: names match without regard to case,
 * values are trimmed, a missing key yields the default; writing replaces the key's value,
 * or adds the key (and its section) when missing; a NULL value deletes the key.
 * Paths may use backslashes; they are turned into slashes here.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *fix_path(const char *path)
{
    char *p = strdup(path ? path : "");
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *trim(char *s)
{
    while (*s && isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the whole file into lines; returns the count (0 when the file is missing). */
static int read_lines(const char *path, char ***lines)
{
    FILE *f = fopen(path, "r");
    int n = 0, cap = 0;
    char buf[4096];
    *lines = NULL;
    if (!f) return 0;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        if (n == cap) { cap = cap ? cap * 2 : 32; *lines = realloc(*lines, cap * sizeof(char *)); }
        (*lines)[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void free_lines(char **lines, int n)
{
    for (int i = 0; i < n; i++) free(lines[i]);
    free(lines);
}

/* Is the line "[section]"? */
static int is_section(const char *line, const char *section)
{
    char tmp[4096];
    strncpy(tmp, line, sizeof tmp - 1); tmp[sizeof tmp - 1] = 0;
    char *t = trim(tmp);
    size_t len = strlen(t);
    if (len < 2 || t[0] != '[' || t[len - 1] != ']') return 0;
    if (!section) return 1;
    t[len - 1] = 0;
    return strcasecmp(trim(t + 1), section) == 0;
}

/* When the line is "key=value" for the key, returns the value's start in buf. */
static char *key_value(const char *line, const char *key, char *buf, size_t size)
{
    strncpy(buf, line, size - 1); buf[size - 1] = 0;
    char *eq = strchr(buf, '=');
    if (!eq) return NULL;
    *eq = 0;
    if (strcasecmp(trim(buf), key) != 0) return NULL;
    return trim(eq + 1);
}

unsigned int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                      char *ret, unsigned int size, const char *file)
{
    char *path = fix_path(file), **lines, buf[4096];
    int n = read_lines(path, &lines), in = 0;
    const char *value = NULL;
    char *copy = NULL;
    free(path);
    if (!ret || size == 0) { free_lines(lines, n); return 0; }
    for (int i = 0; i < n && app && key && !value; i++) {
        if (is_section(lines[i], NULL)) { in = is_section(lines[i], app); continue; }
        if (in) value = key_value(lines[i], key, buf, sizeof buf);
    }
    if (value) {
        size_t len = strlen(value);
        if (len >= 2 && (value[0] == '"' || value[0] == '\'') && value[len - 1] == value[0]) {
            copy = strndup(value + 1, len - 2);
            value = copy;
        }
    } else {
        copy = strdup(def ? def : "");
        char *e = copy + strlen(copy);
        while (e > copy && isspace((unsigned char)e[-1])) *--e = 0;
        value = copy;
    }
    strncpy(ret, value, size - 1);
    ret[size - 1] = 0;
    free(copy);
    free_lines(lines, n);
    return (unsigned int)strlen(ret);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char *path = fix_path(file), **lines, buf[4096];
    int n = read_lines(path, &lines), in = 0, section_end = -1, found = -1;
    if (!app || !key) { free(path); free_lines(lines, n); return 0; }
    for (int i = 0; i < n; i++) {
        if (is_section(lines[i], NULL)) {
            if (in) break;
            in = is_section(lines[i], app);
            if (in) section_end = i + 1;
            continue;
        }
        if (!in) continue;
        if (key_value(lines[i], key, buf, sizeof buf)) { found = i; break; }
        if (*trim(strcpy(buf, lines[i]))) section_end = i + 1;
    }
    FILE *f = fopen(path, "w");
    free(path);
    if (!f) { free_lines(lines, n); return 0; }
    for (int i = 0; i < n; i++) {
        if (i == found) {
            if (value) fprintf(f, "%s=%s\n", key, value);
            continue;
        }
        fprintf(f, "%s\n", lines[i]);
        if (found < 0 && value && i + 1 == section_end) fprintf(f, "%s=%s\n", key, value);
    }
    if (section_end < 0 && value) fprintf(f, "[%s]\n%s=%s\n", app, key, value);
    fclose(f);
    free_lines(lines, n);
    return 1;
}
