/*
 * Stand-in for the two INI functions of Windows' Kernel32 that SOLMEREN.vb declares
 * (GetPrivateProfileStringA, WritePrivateProfileStringA). Built as libKernel32.so; Mono loads it
 * for `Declare ... Lib "Kernel32"` when it is on LD_LIBRARY_PATH.
 * Sections and keys match without case, backslashes in paths are taken as slashes.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAX_LINES 4096

static char *path_of(const char *file) {
    char *p = strdup(file ? file : "");
    for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

static char *trim(char *s) {
    while (isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the file into lines (line ends removed); returns the count, -1 when it cannot be read. */
static int read_lines(const char *file, char **lines) {
    char *path = path_of(file);
    FILE *f = fopen(path, "r");
    free(path);
    if (!f) return -1;
    int n = 0;
    char *line = NULL;
    size_t cap = 0;
    ssize_t len;
    while (n < MAX_LINES && (len = getline(&line, &cap, f)) >= 0) {
        while (len > 0 && (line[len - 1] == '\n' || line[len - 1] == '\r')) line[--len] = 0;
        lines[n++] = strdup(line);
    }
    free(line);
    fclose(f);
    return n;
}

static int is_blank(const char *s) {
    while (isspace((unsigned char)*s)) s++;
    return *s == 0;
}

static void free_lines(char **lines, int n) {
    for (int i = 0; i < n; i++) free(lines[i]);
}

/* Section name of a "[name]" line copied to out, or 0 when the line is no section header. */
static int section_of(const char *line, char *out, size_t size) {
    char buf[1024];
    snprintf(buf, sizeof buf, "%s", line);
    char *s = trim(buf);
    if (*s != '[') return 0;
    char *e = strchr(s, ']');
    if (!e) return 0;
    *e = 0;
    snprintf(out, size, "%s", trim(s + 1));
    return 1;
}

/* Key of a "key=value" line copied to out, with a pointer to its value; 0 when there is none. */
static int key_of(const char *line, char *out, size_t size, const char **value) {
    const char *eq = strchr(line, '=');
    if (!eq || line[0] == ';') return 0;
    char buf[1024];
    snprintf(buf, sizeof buf, "%.*s", (int)(eq - line), line);
    snprintf(out, size, "%s", trim(buf));
    *value = eq + 1;
    return 1;
}

/* Appends a NUL-terminated name to a double-NUL list; returns the new used length. */
static int list_add(char *buf, int size, int used, const char *name) {
    for (const char *c = name; *c && used < size - 2; c++) buf[used++] = *c;
    if (used < size - 1) buf[used++] = 0;
    return used;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *buf, int size, const char *file) {
    char *lines[MAX_LINES], name[1024], k[1024];
    const char *value;
    if (!buf || size <= 0) return 0;
    int n = read_lines(file, lines), used = 0, in = 0;
    const char *found = NULL;
    for (int i = 0; i < n && !found; i++) {
        if (section_of(lines[i], name, sizeof name)) {
            in = app && strcasecmp(name, app) == 0;
            if (!app) used = list_add(buf, size, used, name);
        } else if (in && key_of(lines[i], k, sizeof k, &value)) {
            if (!key) used = list_add(buf, size, used, k);
            else if (strcasecmp(k, key) == 0) found = value;
        }
    }
    if (!app || !key) { /* lists of sections or keys end with a second NUL */
        buf[used] = 0;
        free_lines(lines, n);
        return used > 0 ? (used >= size - 1 ? size - 2 : used) : 0;
    }
    char text[4096];
    snprintf(text, sizeof text, "%s", found ? found : (def ? def : ""));
    char *t = trim(text);
    size_t len = strlen(t);
    if (found && len >= 2 && (t[0] == '"' || t[0] == '\'') && t[len - 1] == t[0]) {
        t[len - 1] = 0;
        t++;
        len -= 2;
    }
    if ((int)len > size - 1) len = size - 1;
    memcpy(buf, t, len);
    buf[len] = 0;
    free_lines(lines, n);
    return (int)len;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file) {
    char *lines[MAX_LINES], name[1024], k[1024];
    const char *value;
    if (!app) return 0;
    int n = read_lines(file, lines);
    if (n < 0) n = 0;
    int start = -1, end = n, at = -1;
    for (int i = 0; i < n; i++) {
        if (section_of(lines[i], name, sizeof name)) {
            if (start >= 0) { end = i; break; }
            if (strcasecmp(name, app) == 0) start = i;
        } else if (start >= 0 && key && key_of(lines[i], k, sizeof k, &value) && strcasecmp(k, key) == 0) {
            at = i;
        }
    }
    char *path = path_of(file);
    FILE *f = fopen(path, "w");
    free(path);
    if (!f) { free_lines(lines, n); return 0; }
    int last = end; /* where a new key goes: after the section's last non-empty line */
    if (start >= 0) while (last > start + 1 && is_blank(lines[last - 1])) last--;
    for (int i = 0; i < n; i++) {
        if (start >= 0 && !key && i >= start && i < end) continue; /* section deleted */
        if (i == at) {
            if (str) fprintf(f, "%s=%s\r\n", key, str);
            continue;
        }
        if (i == last && start >= 0 && at < 0 && key && str) fprintf(f, "%s=%s\r\n", key, str);
        fprintf(f, "%s\r\n", lines[i]);
    }
    if (start >= 0 && last == n && at < 0 && key && str) fprintf(f, "%s=%s\r\n", key, str);
    if (start < 0 && key && str) fprintf(f, "[%s]\r\n%s=%s\r\n", app, key, str);
    fclose(f);
    free_lines(lines, n);
    return 1;
}
