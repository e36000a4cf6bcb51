/*
 * Stand-in for the three Windows kernel32 calls that the App declares in SafeNativeMethods.vb
 * (INI files and a disk's free space), which this machine does not have. Built into
 * libkernel32.so beside UP2013FILE.dll, where Mono looks for "kernel32".
 * The App builds its paths with "\", so a "\" in a file name is read as "/".
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/statvfs.h>

static char *unix_path(const char *p)
{
    char *s = strdup(p), *c;
    for (c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

/* Trims the spaces around s in place and returns its first character. */
static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the whole file into a string; NULL when it can't be read. */
static char *read_all(const char *file)
{
    char *path = unix_path(file), *text = NULL;
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(n + 1);
    n = (long)fread(text, 1, n, f);
    text[n] = 0;
    fclose(f);
    return text;
}

/* Which line is this: 1 for "[section]", 2 for "key=...", else 0. */
static int line_kind(const char *line, const char *name)
{
    char copy[4096], want[1024], *s, *e;
    snprintf(copy, sizeof copy, "%s", line);
    snprintf(want, sizeof want, "%s", name ? name : "");
    name = trim(want);
    s = trim(copy);
    if (*s == '[' && (e = strchr(s, ']')) != NULL) {
        *e = 0;
        return strcasecmp(trim(s + 1), name) == 0 ? 1 : -1;
    }
    if ((e = strchr(s, '=')) == NULL) return 0;
    *e = 0;
    return strcasecmp(trim(s), name) == 0 ? 2 : 0;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    const char *value = def ? def : "";
    char *text = read_all(file), *line, *next, *found = NULL;
    int in_section = 0;
    for (line = text; line && *line; line = next) {
        next = line + strcspn(line, "\r\n");
        if (*next) *next++ = 0;
        int kind = line_kind(line, section);
        if (kind != 0) in_section = kind == 1;
        else if (in_section && line_kind(line, key) == 2) {
            found = trim(strchr(line, '=') + 1);
            break;
        }
    }
    if (found) value = found;
    int n = 0;
    if (size > 0) {
        n = (int)strlen(value);
        if (n > size - 1) n = size - 1;
        memcpy(buffer, value, n);
        buffer[n] = 0;
    }
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *text = read_all(file), *line, *next, *path;
    size_t cap = (text ? strlen(text) : 0) + strlen(section) + strlen(key) + strlen(value ? value : "") + 16;
    char *out = malloc(cap);
    int in_section = 0, done = 0;
    size_t o = 0;
    if (!value) value = "";
    for (line = text; line && *line; line = next) {
        next = line + strcspn(line, "\r\n");
        int crlf = *next == '\r';
        if (*next) *next++ = 0;
        if (*next == '\n' && crlf) next++;
        int kind = line_kind(line, section);
        if (in_section && !done && (kind == 1 || kind == -1)) {
            /* The section ends here without the key: add it at its end. */
            o += sprintf(out + o, "%s=%s\n", key, value);
            done = 1;
        }
        if (kind == 1 || kind == -1) in_section = kind == 1;
        if (in_section && !done && line_kind(line, key) == 2) {
            o += sprintf(out + o, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        o += sprintf(out + o, "%s\n", line);
    }
    if (!done && !in_section) o += sprintf(out + o, "[%s]\n", section);
    if (!done) o += sprintf(out + o, "%s=%s\n", key, value);
    path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    int ok = f && fwrite(out, 1, o, f) == o;
    if (f && fclose(f) != 0) ok = 0;
    free(out);
    free(text);
    return ok;
}

int GetDiskFreeSpaceExA(const char *dir, long long *free_to_caller, long long *total,
                        long long *total_free)
{
    struct statvfs st;
    char *path = unix_path(dir);
    int r = statvfs(path, &st);
    free(path);
    if (r != 0) return 0;
    *free_to_caller = (long long)st.f_bavail * st.f_frsize;
    *total = (long long)st.f_blocks * st.f_frsize;
    *total_free = (long long)st.f_bfree * st.f_frsize;
    return 1;
}
