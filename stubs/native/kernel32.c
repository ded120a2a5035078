/* Stand-in for Windows' kernel32.dll: the private-profile (.ini file) calls that IniFileUtil makes,
 * reading and writing the named text file for real. Built as libkernel32.so for Mono. */
#include <ctype.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Trims the blanks around s in place and returns its first non-blank character. */
static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

/* Reads the whole file into lines; returns the count, or -1 when it can't be read. */
static int read_lines(const char *path, char ***lines)
{
    FILE *f = fopen(path, "r");
    char buf[4096];
    int n = 0;
    *lines = NULL;
    if (!f) return -1;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = '\0';
        *lines = realloc(*lines, sizeof(char *) * (n + 1));
        (*lines)[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void free_lines(char **lines, int n)
{
    int i;
    for (i = 0; i < n; i++) free(lines[i]);
    free(lines);
}

/* Is line the header of section? */
static int is_section(const char *line, const char *section)
{
    char tmp[4096], *s, *close;
    snprintf(tmp, sizeof tmp, "%s", line);
    s = trim(tmp);
    if (*s != '[' || !(close = strchr(s, ']'))) return -1;
    *close = '\0';
    return strcasecmp(trim(s + 1), section) == 0;
}

/* If line sets key, returns a pointer to its value inside a copy held in tmp. */
static char *key_value(const char *line, const char *key, char *tmp, size_t size)
{
    char *eq;
    snprintf(tmp, size, "%s", line);
    if (!(eq = strchr(tmp, '='))) return NULL;
    *eq = '\0';
    return strcasecmp(trim(tmp), key) == 0 ? trim(eq + 1) : NULL;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *path)
{
    char **lines, tmp[4096];
    const char *value = def ? def : "";
    int n = read_lines(path, &lines), i, in = 0, len;
    for (i = 0; i < n; i++) {
        int sec = is_section(lines[i], section);
        char *v;
        if (sec >= 0) in = sec;
        else if (in && (v = key_value(lines[i], key, tmp, sizeof tmp))) { value = v; break; }
    }
    len = (int)strlen(value);
    if (size <= 0) len = 0;
    else if (len > size - 1) len = size - 1;
    if (size > 0) { memcpy(ret, value, len); ret[len] = '\0'; }
    if (n > 0) free_lines(lines, n);
    return len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *path)
{
    char **lines, tmp[4096];
    int n = read_lines(path, &lines), i, in = 0, found_section = 0, at = -1, replace = 0;
    FILE *f;
    if (n < 0) n = 0;
    if (!value) value = "";
    for (i = 0; i < n; i++) {
        int sec = is_section(lines[i], section);
        if (sec >= 0) {
            in = sec;
            if (sec) { found_section = 1; at = i + 1; }
        } else if (in) {
            if (key_value(lines[i], key, tmp, sizeof tmp)) { at = i; replace = 1; break; }
            if (*trim(strcpy(tmp, lines[i]))) at = i + 1;
        }
    }
    if (!(f = fopen(path, "w"))) {
        int err = errno;
        free_lines(lines, n);
        errno = err;
        return 0;
    }
    for (i = 0; i < n; i++) {
        if (i == at) fprintf(f, "%s=%s\n", key, value);
        if (!(replace && i == at)) fprintf(f, "%s\n", lines[i]);
    }
    if (!found_section) fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    else if (at == n) fprintf(f, "%s=%s\n", key, value);
    free_lines(lines, n);
    return fclose(f) == 0;
}
