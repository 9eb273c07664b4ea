/* Stand-in for the two INI calls of Windows' kernel32 that modIni.vb declares
   (GetPrivateProfileStringA, WritePrivateProfileStringA), built as libkernel32.so
   so that Mono finds it next to App.exe. Windows semantics: sections and keys match
   without case, a missing file, section or key gives the default, the copy is cut to
   nSize - 1 and ends with NUL; a write creates the file, section or key, or updates it. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the file as lines; the caller frees lines[0] (the whole text) and lines. */
static char **read_lines(const char *file, int *count)
{
    FILE *f = fopen(file, "rb");
    long size;
    char *text, **lines, *p;
    int n = 0;
    *count = 0;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(size + 1);
    size = (long)fread(text, 1, size, f);
    fclose(f);
    text[size] = 0;
    lines = malloc(sizeof(char *) * (size + 2));
    for (p = text; ; ) {
        char *nl = strchr(p, '\n');
        lines[n++] = p;
        if (!nl) break;
        *nl = 0;
        if (nl > p && nl[-1] == '\r') nl[-1] = 0;
        p = nl + 1;
    }
    if (n > 0 && *lines[n - 1] == 0) n--;
    *count = n;
    if (n == 0) { lines[0] = text; }
    return lines;
}

/* Section header name of a line, or NULL. Cuts the line in place. */
static char *section_of(char *line)
{
    char *s = trim(line), *e;
    if (*s != '[' || !(e = strchr(s, ']'))) return NULL;
    *e = 0;
    return trim(s + 1);
}

/* Key of a "key=value" line (value through *value), or NULL. Cuts the line in place. */
static char *key_of(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq || *trim(line) == ';') return NULL;
    *eq = 0;
    *value = trim(eq + 1);
    return trim(line);
}

long GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                              char *ret, unsigned int size, const char *file)
{
    int count, i, in_section = 0;
    char **lines = read_lines(file, &count);
    const char *found = def ? def : "";
    char *copy = NULL, *text = lines ? lines[0] : NULL;
    size_t len;
    for (i = 0; i < count; i++) {
        char *line = strdup(lines[i]), *name, *value;
        if ((name = section_of(line)) != NULL)
            in_section = strcasecmp(name, app) == 0;
        else if (in_section && (name = key_of(line, &value)) != NULL && strcasecmp(name, key) == 0) {
            len = strlen(value);
            if (len >= 2 && (value[0] == '"' || value[0] == '\'') && value[len - 1] == value[0]) {
                value[len - 1] = 0;
                value++;
            }
            copy = strdup(value);
            found = copy;
            free(line);
            break;
        }
        free(line);
    }
    len = 0;
    if (size > 0) {
        len = strlen(found);
        if (len > size - 1) len = size - 1;
        memcpy(ret, found, len);
        ret[len] = 0;
    }
    free(copy);
    free(text);
    free(lines);
    return (long)len;
}

long WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    int count, i, in_section = 0, section_end = -1, key_line = -1;
    char **lines = read_lines(file, &count);
    FILE *f;
    for (i = 0; i < count; i++) {
        char *line = strdup(lines[i]), *name, *v;
        if ((name = section_of(line)) != NULL)
            in_section = strcasecmp(name, app) == 0;
        else if (in_section && (name = key_of(line, &v)) != NULL && strcasecmp(name, key) == 0)
            key_line = i;
        if (in_section && *trim(lines[i]) != 0) section_end = i;
        free(line);
    }
    f = fopen(file, "wb");
    if (!f) { if (lines) { free(lines[0]); free(lines); } return 0; }
    for (i = 0; i < count; i++) {
        if (i == key_line) fprintf(f, "%s=%s\r\n", key, value);
        else fprintf(f, "%s\r\n", lines[i]);
        if (i == section_end && key_line < 0) fprintf(f, "%s=%s\r\n", key, value);
    }
    if (section_end < 0) fprintf(f, "[%s]\r\n%s=%s\r\n", app, key, value);
    fclose(f);
    if (lines) { free(lines[0]); free(lines); }
    return 1;
}
