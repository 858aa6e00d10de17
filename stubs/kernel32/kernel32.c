/*
 * Stand-in for kernel32.dll on Linux: the two profile (INI) calls that Support.vb and GONG.vb
 * declare. Mono finds the built libkernel32.so beside the assembly that declares them.
 * Section and key names match without regard to case, values are trimmed, lines end in CRLF,
 * a NULL value deletes the key and a NULL key deletes the section. Backslashes in the file
 * name are read as the path separator.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **line; int count; } ini_t;

static void path_of(const char *name, char *out, size_t size)
{
    snprintf(out, size, "%s", name);
    for (char *p = out; *p; p++)
        if (*p == '\\') *p = '/';
}

static char *trim(char *s)
{
    char *end;
    while (*s == ' ' || *s == '\t') s++;
    end = s + strlen(s);
    while (end > s && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n')) end--;
    *end = '\0';
    return s;
}

/* Reads the file into lines without their line ends; a missing file gives no lines. */
static void ini_read(const char *file, ini_t *ini)
{
    FILE *f = fopen(file, "rb");
    char buffer[4096];
    ini->line = NULL;
    ini->count = 0;
    if (f == NULL) return;
    while (fgets(buffer, sizeof buffer, f) != NULL) {
        size_t n = strlen(buffer);
        while (n > 0 && (buffer[n - 1] == '\n' || buffer[n - 1] == '\r')) buffer[--n] = '\0';
        ini->line = realloc(ini->line, sizeof(char *) * (ini->count + 1));
        ini->line[ini->count++] = strdup(buffer);
    }
    fclose(f);
}

static void ini_free(ini_t *ini)
{
    for (int i = 0; i < ini->count; i++) free(ini->line[i]);
    free(ini->line);
}

/* Index of the header line of section, or -1. */
static int find_section(ini_t *ini, const char *section)
{
    for (int i = 0; i < ini->count; i++) {
        char copy[4096], wanted[4096], *s;
        snprintf(copy, sizeof copy, "%s", ini->line[i]);
        snprintf(wanted, sizeof wanted, "%s", section);
        s = trim(copy);
        if (*s == '[' && strchr(s, ']') != NULL) {
            *strchr(s, ']') = '\0';
            if (strcasecmp(trim(s + 1), trim(wanted)) == 0) return i;
        }
    }
    return -1;
}

/* Index of the line after the last line of the section that starts at header. */
static int section_end(ini_t *ini, int header)
{
    int i = header + 1;
    while (i < ini->count) {
        char copy[4096];
        snprintf(copy, sizeof copy, "%s", ini->line[i]);
        if (*trim(copy) == '[') break;
        i++;
    }
    return i;
}

/* Index of the key's line inside the section, or -1; value receives the trimmed value. */
static int find_key(ini_t *ini, int header, const char *key, char *value, size_t size)
{
    int end = section_end(ini, header);
    char wanted[2048];
    snprintf(wanted, sizeof wanted, "%s", key);
    for (int i = header + 1; i < end; i++) {
        char copy[4096], *equal, *name;
        snprintf(copy, sizeof copy, "%s", ini->line[i]);
        name = trim(copy);
        if (*name == ';' || (equal = strchr(name, '=')) == NULL) continue;
        *equal = '\0';
        if (strcasecmp(trim(name), trim(wanted)) == 0) {
            if (value != NULL) snprintf(value, size, "%s", trim(equal + 1));
            return i;
        }
    }
    return -1;
}

static int ini_write(const char *file, ini_t *ini)
{
    FILE *f = fopen(file, "wb");
    if (f == NULL) return 0;
    for (int i = 0; i < ini->count; i++) fprintf(f, "%s\r\n", ini->line[i]);
    return fclose(f) == 0;
}

static void remove_lines(ini_t *ini, int from, int to)
{
    for (int i = from; i < to; i++) free(ini->line[i]);
    memmove(ini->line + from, ini->line + to, sizeof(char *) * (ini->count - to));
    ini->count -= to - from;
}

static void insert_line(ini_t *ini, int at, const char *text)
{
    ini->line = realloc(ini->line, sizeof(char *) * (ini->count + 1));
    memmove(ini->line + at + 1, ini->line + at, sizeof(char *) * (ini->count - at));
    ini->line[at] = strdup(text);
    ini->count++;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *deflt,
                             char *returned, int size, const char *name)
{
    char file[4096], value[4096];
    ini_t ini;
    int header, length;
    if (returned == NULL || size <= 0) return 0;
    snprintf(value, sizeof value, "%s", deflt == NULL ? "" : deflt);
    path_of(name, file, sizeof file);
    ini_read(file, &ini);
    if (section != NULL && key != NULL && (header = find_section(&ini, section)) >= 0)
        find_key(&ini, header, key, value, sizeof value);
    ini_free(&ini);
    length = (int)strlen(trim(value));
    if (length > size - 1) length = size - 1;
    memcpy(returned, trim(value), length);
    returned[length] = '\0';
    return length;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *name)
{
    char file[4096], text[8192], scratch[4096] = "";
    ini_t ini;
    int header, line, result;
    if (section == NULL) return 1;
    path_of(name, file, sizeof file);
    ini_read(file, &ini);
    header = find_section(&ini, section);
    if (key == NULL) {
        if (header >= 0) remove_lines(&ini, header, section_end(&ini, header));
    } else if (value == NULL) {
        if (header >= 0 && (line = find_key(&ini, header, key, NULL, 0)) >= 0) remove_lines(&ini, line, line + 1);
    } else {
        snprintf(text, sizeof text, "%s=%s", key, value);
        if (header < 0) {
            snprintf(scratch, sizeof scratch, "[%s]", section);
            insert_line(&ini, ini.count, scratch);
            insert_line(&ini, ini.count, text);
        } else if ((line = find_key(&ini, header, key, NULL, 0)) >= 0) {
            free(ini.line[line]);
            ini.line[line] = strdup(text);
        } else {
            line = section_end(&ini, header);
            while (line > header + 1 && *trim(strncpy(scratch, ini.line[line - 1], sizeof scratch - 1)) == '\0') line--;
            insert_line(&ini, line, text);
        }
    }
    result = ini_write(file, &ini);
    ini_free(&ini);
    return result;
}
