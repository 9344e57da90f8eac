/*
 * Stand-in for the Windows DLL Kernel32, built into libKernel32.so: only the functions that
 * PerformanceTimer and the API module declare. The performance counter is the monotonic clock
 * in nanoseconds. The profile functions read and write INI files as Windows does: paths may use
 * backslashes and are relative to the current directory; the system profile (the Get/WriteProfile
 * functions, or a null file name) is win.ini in the current directory; sections and keys match
 * without regard to case.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define MAXLINES 4096

int QueryPerformanceCounter(long long *count)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *count = ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}

int QueryPerformanceFrequency(long long *frequency)
{
    *frequency = 1000000000LL;
    return 1;
}

static void path_of(const char *file, char *path, size_t size)
{
    snprintf(path, size, "%s", file ? file : "win.ini");
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
}

/* Reads the file into lines, ends of line removed; returns the count, or -1 when it is absent. */
static int load(const char *file, char **lines)
{
    char path[4096], buf[4096];
    int n = 0;
    path_of(file, path, sizeof path);
    FILE *f = fopen(path, "r");
    if (!f)
        return -1;
    while (n < MAXLINES && fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        lines[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void unload(char **lines, int n)
{
    for (int i = 0; i < n; i++)
        free(lines[i]);
}

/* Copies s without the white space around it, at most size - 1 characters. */
static void trim(const char *s, size_t len, char *out, size_t size)
{
    while (len && isspace((unsigned char)*s))
        s++, len--;
    while (len && isspace((unsigned char)s[len - 1]))
        len--;
    if (len >= size)
        len = size - 1;
    memcpy(out, s, len);
    out[len] = 0;
}

/* The section name of a "[name]" line, else 0. */
static int header(const char *line, char *name, size_t size)
{
    char t[4096];
    trim(line, strlen(line), t, sizeof t);
    size_t len = strlen(t);
    if (len < 2 || t[0] != '[' || t[len - 1] != ']')
        return 0;
    trim(t + 1, len - 2, name, size);
    return 1;
}

/* Splits a "key=value" line; 0 for a blank line, a comment or a line without '='. */
static int entry(const char *line, char *key, char *value, size_t size)
{
    const char *eq = strchr(line, '=');
    if (!eq || line[strspn(line, " \t")] == ';')
        return 0;
    trim(line, eq - line, key, size);
    trim(eq + 1, strlen(eq + 1), value, size);
    return 1;
}

/* Index of the section's header line, or -1; *end is the index that ends the section. */
static int find_section(char **lines, int n, const char *section, int *end)
{
    char name[4096];
    int start = -1;
    for (int i = 0; i < n; i++) {
        if (!header(lines[i], name, sizeof name))
            continue;
        if (start >= 0) {
            *end = i;
            return start;
        }
        if (section && strcasecmp(name, section) == 0)
            start = i;
    }
    *end = n;
    return start;
}

/* Index of the key's line in the section, or -1; its value goes into value. */
static int find_key(char **lines, int n, const char *section, const char *key, char *value, size_t size)
{
    char k[4096], v[4096], want[4096];
    int end, start = find_section(lines, n, section, &end);
    if (start < 0 || !key)
        return -1;
    trim(key, strlen(key), want, sizeof want);
    for (int i = start + 1; i < end; i++)
        if (entry(lines[i], k, v, sizeof k) && strcasecmp(k, want) == 0) {
            snprintf(value, size, "%s", v);
            return i;
        }
    return -1;
}

int GetPrivateProfileString(const char *section, const char *key, const char *deflt,
                            char *buffer, int size, const char *file)
{
    char *lines[MAXLINES], value[4096];
    int n = load(file, lines);
    if (find_key(lines, n, section, key, value, sizeof value) < 0)
        trim(deflt ? deflt : "", deflt ? strlen(deflt) : 0, value, sizeof value);
    unload(lines, n);
    if (size <= 0)
        return 0;
    snprintf(buffer, size, "%s", value);
    return strlen(buffer);
}

int GetProfileString(const char *section, const char *key, const char *deflt, char *buffer, int size)
{
    return GetPrivateProfileString(section, key, deflt, buffer, size, NULL);
}

int GetPrivateProfileInt(const char *section, const char *key, int deflt, const char *file)
{
    char *lines[MAXLINES], value[4096];
    int n = load(file, lines);
    int found = find_key(lines, n, section, key, value, sizeof value) >= 0;
    unload(lines, n);
    return found ? (int)strtol(value, NULL, 10) : deflt;
}

int GetProfileInt(const char *section, const char *key, int deflt)
{
    return GetPrivateProfileInt(section, key, deflt, NULL);
}

/* Appends s and its null to buffer at *used when it fits with the closing null. */
static int append(char *buffer, int size, int *used, const char *s)
{
    int len = strlen(s) + 1;
    if (*used + len + 1 > size)
        return 0;
    memcpy(buffer + *used, s, len);
    *used += len;
    return 1;
}

/*
 * Each string ends with a null and one more null ends the list; the count leaves that one out.
 * A comment or a line without '=' comes back as it stands, blank lines not at all.
 */
int GetPrivateProfileSection(const char *section, char *buffer, int size, const char *file)
{
    char *lines[MAXLINES], k[4096], v[4096], kv[8194];
    int end, used = 0, n = load(file, lines);
    int start = find_section(lines, n, section, &end);
    for (int i = start + 1; start >= 0 && i < end; i++) {
        if (entry(lines[i], k, v, sizeof k))
            snprintf(kv, sizeof kv, "%s=%s", k, v);
        else
            trim(lines[i], strlen(lines[i]), kv, sizeof kv);
        if (*kv && !append(buffer, size, &used, kv))
            break;
    }
    unload(lines, n);
    if (size > 0)
        buffer[used] = 0;
    return used;
}

int GetPrivateProfileSectionNames(char *buffer, int size, const char *file)
{
    char *lines[MAXLINES], name[4096];
    int used = 0, n = load(file, lines);
    for (int i = 0; i < n; i++)
        if (header(lines[i], name, sizeof name) && !append(buffer, size, &used, name))
            break;
    unload(lines, n);
    if (size > 0)
        buffer[used] = 0;
    return used;
}

/*
 * Replaces the key's value, or adds the key and, where missing, its section. A null value deletes
 * the key and a null key the section. With a null section nothing is written: every write goes
 * straight to the file, so a flush has nothing to do.
 */
int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    char *lines[MAXLINES], path[4096], old[4096];
    if (!section)
        return 1;
    int end, n = load(file, lines);
    if (n < 0)
        n = 0;
    int start = find_section(lines, n, section, &end);
    int at = find_key(lines, n, section, key, old, sizeof old);
    int last = start;
    for (int i = start + 1; start >= 0 && i < end; i++)
        if (lines[i][strspn(lines[i], " \t")])
            last = i;

    path_of(file, path, sizeof path);
    FILE *f = fopen(path, "w");
    if (!f) {
        unload(lines, n);
        return 0;
    }
    for (int i = 0; i < n; i++) {
        if (!key && i >= start && i < end && start >= 0)
            continue;
        if (i != at)
            fprintf(f, "%s\n", lines[i]);
        else if (value)
            fprintf(f, "%s=%s\n", key, value);
        if (i == last && at < 0 && key && value)
            fprintf(f, "%s=%s\n", key, value);
    }
    if (start < 0 && key && value)
        fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    fclose(f);
    unload(lines, n);
    return 1;
}

int WriteProfileString(const char *section, const char *key, const char *value)
{
    return WritePrivateProfileString(section, key, value, NULL);
}
