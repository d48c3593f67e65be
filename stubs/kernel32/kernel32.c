/*
 * Stand-in for Windows' kernel32.dll, built as libkernel32.so beside the program so that Mono
 * finds it for Winapi32.vb's Declare statements. It holds only what the program calls:
 * GetPrivateProfileStringA and WritePrivateProfileStringA, reading and writing real INI files
 * (sections and keys matched without regard to case, backslashes in the path taken as folder
 * separators), and Sleep.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* Reads the whole file into a NULL-terminated array of lines; NULL when the file is missing. */
static char **read_lines(const char *path, int *count)
{
    FILE *f = fopen(path, "r");
    char buf[4096], **lines = NULL;
    *count = 0;
    if (!f) return NULL;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        lines = realloc(lines, sizeof(char *) * (*count + 2));
        lines[(*count)++] = strdup(buf);
    }
    fclose(f);
    if (!lines) lines = calloc(1, sizeof(char *));
    lines[*count] = NULL;
    return lines;
}

static void free_lines(char **lines, int count)
{
    int i;
    for (i = 0; i < count; i++) free(lines[i]);
    free(lines);
}

/* True when line is "[section]", compared without regard to case. */
static int is_section(const char *line, const char *section)
{
    char tmp[4096], *t, *close;
    strncpy(tmp, line, sizeof tmp - 1);
    tmp[sizeof tmp - 1] = 0;
    t = trim(tmp);
    if (*t != '[') return 0;
    close = strchr(t, ']');
    if (!close) return 0;
    *close = 0;
    return section == NULL || strcasecmp(trim(t + 1), section) == 0;
}

/* Returns the value part when line is "key=value" for this key, else NULL. */
static char *key_value(char *line, const char *key, char *out, size_t outsize)
{
    char tmp[4096], *eq;
    strncpy(tmp, line, sizeof tmp - 1);
    tmp[sizeof tmp - 1] = 0;
    eq = strchr(tmp, '=');
    if (!eq) return NULL;
    *eq = 0;
    if (strcasecmp(trim(tmp), key) != 0) return NULL;
    strncpy(out, trim(eq + 1), outsize - 1);
    out[outsize - 1] = 0;
    return out;
}

static unsigned copy_out(const char *value, char *ret, unsigned size)
{
    size_t n = strlen(value);
    if (size == 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(ret, value, n);
    ret[n] = 0;
    return (unsigned)n;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *ret,
                                  unsigned size, const char *file)
{
    char *path = unix_path(file), value[4096];
    int count, i, in_section = 0;
    char **lines = read_lines(path, &count);
    unsigned n;
    char defbuf[4096];

    free(path);
    if (lines) {
        for (i = 0; i < count; i++) {
            if (is_section(lines[i], NULL)) {
                in_section = is_section(lines[i], app);
                continue;
            }
            if (in_section && key_value(lines[i], key, value, sizeof value)) {
                n = copy_out(value, ret, size);
                free_lines(lines, count);
                return n;
            }
        }
        free_lines(lines, count);
    }
    strncpy(defbuf, def ? def : "", sizeof defbuf - 1);
    defbuf[sizeof defbuf - 1] = 0;
    return copy_out(trim(defbuf), ret, size);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    char *path = unix_path(file), value[4096];
    int count = 0, i, in_section = 0, section_end = -1, written = 0;
    char **lines = read_lines(path, &count);
    FILE *f;

    if (!lines) lines = calloc(1, sizeof(char *));
    for (i = 0; i < count; i++) {
        if (is_section(lines[i], NULL)) {
            if (in_section) break;
            in_section = is_section(lines[i], app);
            if (in_section) section_end = i + 1;
            continue;
        }
        if (in_section) {
            if (strlen(trim(lines[i])) > 0) section_end = i + 1;
            if (key && key_value(lines[i], key, value, sizeof value)) {
                free(lines[i]);
                lines[i] = NULL;
                section_end = i;
                break;
            }
        }
    }
    f = fopen(path, "w");
    free(path);
    if (!f) {
        free_lines(lines, count);
        return 0;
    }
    for (i = 0; i <= count; i++) {
        if (i == section_end && key && str && !written) {
            fprintf(f, "%s=%s\n", key, str);
            written = 1;
        }
        if (i < count && lines[i]) fprintf(f, "%s\n", lines[i]);
    }
    if (!written && key && str) fprintf(f, "[%s]\n%s=%s\n", app, key, str);
    fclose(f);
    free_lines(lines, count);
    return 1;
}

void Sleep(unsigned milliseconds)
{
    usleep(milliseconds * 1000);
}
