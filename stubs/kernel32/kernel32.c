/*
 * Stand-in for Windows' kernel32.dll: the three profile-string (INI file) functions that
 * src/Useful.vb declares, built to libkernel32.so for Mono. Sections and keys match without
 * regard to case, values are trimmed, and a '\' in a file name is taken as '/'.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct {
    char **line;
    int count;
} ini_file;

static char *unix_path(const char *file)
{
    char *p = strdup(file), *c;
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
        *--e = 0;
    return s;
}

/* Reads the file a line an entry; a missing file gives no lines. */
static void ini_load(const char *file, ini_file *ini)
{
    char *path = unix_path(file), *text, *start, *end;
    FILE *f = fopen(path, "rb");
    long size;

    ini->line = NULL;
    ini->count = 0;
    free(path);
    if (!f)
        return;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(size + 1);
    size = (long)fread(text, 1, size, f);
    text[size] = 0;
    fclose(f);
    for (start = text; *start || start < text + size;) {
        end = strchr(start, '\n');
        if (end)
            *end = 0;
        if (*start && start[strlen(start) - 1] == '\r')
            start[strlen(start) - 1] = 0;
        ini->line = realloc(ini->line, (ini->count + 1) * sizeof(char *));
        ini->line[ini->count++] = strdup(start);
        if (!end)
            break;
        start = end + 1;
    }
    free(text);
}

static void ini_free(ini_file *ini)
{
    int i;
    for (i = 0; i < ini->count; i++)
        free(ini->line[i]);
    free(ini->line);
}

/* The section name of a "[name]" line, trimmed, in buf; NULL for any other line. */
static char *section_name(const char *line, char *buf, size_t size)
{
    char *name, *close;
    snprintf(buf, size, "%s", line);
    name = trim(buf);
    if (*name != '[' || !(close = strchr(name, ']')))
        return NULL;
    *close = 0;
    return trim(name + 1);
}

/* Index of the line after "[section]", or -1 when the file has no such section. */
static int section_start(const ini_file *ini, const char *section)
{
    char buf[1024], *name;
    int i;
    for (i = 0; i < ini->count; i++)
        if ((name = section_name(ini->line[i], buf, sizeof buf)) && !strcasecmp(name, section))
            return i + 1;
    return -1;
}

static int section_end(const ini_file *ini, int start)
{
    char buf[1024];
    while (start < ini->count && !section_name(ini->line[start], buf, sizeof buf))
        start++;
    return start;
}

/* Splits a "key = value" line into its trimmed parts in buf; 0 for a line without '='. */
static int split_entry(const char *line, char *buf, size_t size, char **key, char **value)
{
    char *eq;
    snprintf(buf, size, "%s", line);
    if (!(eq = strchr(buf, '=')))
        return 0;
    *eq = 0;
    *key = trim(buf);
    *value = trim(eq + 1);
    return 1;
}

static int find_key(const ini_file *ini, const char *section, const char *key, int *end)
{
    char buf[4096], *k, *v;
    int i, start = section_start(ini, section);
    *end = -1;
    if (start < 0)
        return -1;
    *end = section_end(ini, start);
    for (i = start; i < *end; i++)
        if (split_entry(ini->line[i], buf, sizeof buf, &k, &v) && !strcasecmp(k, key))
            return i;
    return -1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *out, int size, const char *file)
{
    ini_file ini;
    char buf[4096], valbuf[4096], *k, *value;
    int end, i, len;

    if (size <= 0)
        return 0;
    snprintf(valbuf, sizeof valbuf, "%s", def ? def : "");
    value = trim(valbuf);
    ini_load(file, &ini);
    i = find_key(&ini, section, key, &end);
    if (i >= 0 && split_entry(ini.line[i], buf, sizeof buf, &k, &value)) {
        snprintf(valbuf, sizeof valbuf, "%s", value);
        value = valbuf;
    }
    ini_free(&ini);
    len = (int)strlen(value);
    if (len > size - 1)
        len = size - 1;
    memcpy(out, value, len);
    out[len] = 0;
    return len;
}

int GetPrivateProfileSectionA(const char *section, char *out, int size, const char *file)
{
    ini_file ini;
    char buf[4096], entry[8200], *k, *v;
    int i, start, end, len, pos = 0, cut = 0;

    if (size < 2) {
        if (size == 1)
            out[0] = 0;
        return 0;
    }
    ini_load(file, &ini);
    start = section_start(&ini, section);
    end = start < 0 ? -1 : section_end(&ini, start);
    for (i = start; i >= 0 && i < end && !cut; i++) {
        if (split_entry(ini.line[i], buf, sizeof buf, &k, &v))
            snprintf(entry, sizeof entry, "%s=%s", k, v);
        else {
            snprintf(buf, sizeof buf, "%s", ini.line[i]);
            snprintf(entry, sizeof entry, "%s", trim(buf));
        }
        if (!*entry)
            continue;
        len = (int)strlen(entry) + 1;
        if (pos + len > size - 1) {
            /* it doesn't fit: as much as does, two NULs at the end, size - 2 */
            memcpy(out + pos, entry, size - 2 - pos);
            pos = size - 2;
            cut = 1;
        } else {
            memcpy(out + pos, entry, len);
            pos += len;
        }
    }
    ini_free(&ini);
    out[pos] = 0;
    if (cut)
        out[pos + 1] = 0;
    return pos;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    ini_file ini;
    char *path, entry[8200];
    int i, end, at;
    FILE *f;

    ini_load(file, &ini);
    snprintf(entry, sizeof entry, "%s=%s", key, value);
    i = find_key(&ini, section, key, &end);
    ini.line = realloc(ini.line, (ini.count + 2) * sizeof(char *));
    if (i >= 0) {
        free(ini.line[i]);
        ini.line[i] = strdup(entry);
    } else {
        if (end < 0) {
            snprintf(entry, sizeof entry, "[%s]", section);
            ini.line[ini.count++] = strdup(entry);
            snprintf(entry, sizeof entry, "%s=%s", key, value);
            end = ini.count;
        }
        /* a new key goes after the section's last line that isn't blank */
        for (at = end; at > 0 && !ini.line[at - 1][strspn(ini.line[at - 1], " \t")]; at--)
            ;
        memmove(ini.line + at + 1, ini.line + at, (ini.count - at) * sizeof(char *));
        ini.line[at] = strdup(entry);
        ini.count++;
    }
    path = unix_path(file);
    f = fopen(path, "wb");
    free(path);
    if (f) {
        for (i = 0; i < ini.count; i++)
            fprintf(f, "%s\r\n", ini.line[i]);
        fclose(f);
    }
    ini_free(&ini);
    return f != NULL;
}
