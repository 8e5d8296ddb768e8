/* Stand-in for Windows' kernel32: the two INI functions that clsIni declares, for Mono on Linux.
   The build puts it beside SendMailX.exe as libkernel32.so. Sections and keys match whatever
   their case; the code's `\` paths are read as `/`. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s) {
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

static FILE *open_ini(const char *file, const char *mode) {
    char *path = strdup(file), *c;
    FILE *f;
    for (c = path; *c; c++) if (*c == '\\') *c = '/';
    f = fopen(path, mode);
    free(path);
    return f;
}

static char *read_ini(const char *file) {
    FILE *f = open_ini(file, "rb");
    char *text;
    long n;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    text = malloc(n + 1);
    text[fread(text, 1, n, f)] = 0;
    fclose(f);
    return text;
}

/* In text: where the section's last line ends (-1 without the section), and the key's line
   start, value start and line end (-1 without the key). */
static void find(const char *text, const char *section, const char *key,
                 long *section_end, long *key_start, long *value_start, long *key_end) {
    int inside = 0;
    long start = 0, end;
    char line[1024], *x, *eq;
    *section_end = *key_start = -1;
    while (text[start]) {
        for (end = start; text[end] && text[end] != '\n'; end++) ;
        snprintf(line, sizeof line, "%.*s", (int)(end - start), text + start);
        x = trim(line);
        if (*x == '[') {
            if ((eq = strchr(x, ']'))) *eq = 0;
            inside = !strcasecmp(trim(x + 1), section);
        } else if (inside && (eq = strchr(x, '='))) {
            *eq = 0;
            if (*key_start < 0 && !strcasecmp(trim(x), key)) {
                *key_start = start;
                *value_start = start + (strchr(text + start, '=') - (text + start)) + 1;
                *key_end = end;
            }
        }
        if (inside && *x) *section_end = text[end] ? end + 1 : end;
        start = text[end] ? end + 1 : end;
    }
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file) {
    char *text = read_ini(file), *value = NULL;
    const char *found = def ? def : "";
    long section_end, key_start, value_start, key_end;
    int n = 0;
    if (text) {
        find(text, section, key, &section_end, &key_start, &value_start, &key_end);
        if (key_start >= 0) found = trim(value = strndup(text + value_start, key_end - value_start));
    }
    if (size > 0) {
        n = strlen(found);
        if (n > size - 1) n = size - 1;
        memcpy(buffer, found, n);
        buffer[n] = 0;
    }
    free(value);
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file) {
    char *text = read_ini(file);
    long section_end, key_start, value_start, key_end, n;
    FILE *f;
    if (!text) text = calloc(1, 1);
    find(text, section, key, &section_end, &key_start, &value_start, &key_end);
    if (!(f = open_ini(file, "wb"))) {
        free(text);
        return 0;
    }
    if (key_start >= 0) {
        fwrite(text, 1, key_start, f);
        fprintf(f, "%s=%s%s", key, value, text + key_end);
    } else if (section_end >= 0) {
        fwrite(text, 1, section_end, f);
        fprintf(f, "%s%s=%s\n%s", text[section_end - 1] == '\n' ? "" : "\n", key, value, text + section_end);
    } else {
        n = strlen(text);
        fprintf(f, "%s%s[%s]\n%s=%s\n", text, n && text[n - 1] != '\n' ? "\n" : "", section, key, value);
    }
    fclose(f);
    free(text);
    return 1;
}
