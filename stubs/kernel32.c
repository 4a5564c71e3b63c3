/*
 * Stand-in for Windows' Kernel32 profile functions, GetPrivateProfileString and
 * WritePrivateProfileString, which Mono lacks. Mono sends the program's kernel32.dll imports into
 * the process itself, so this library is built with gcc and loaded with LD_PRELOAD. Paths are used
 * as they are given. Strings arrive as UTF-8.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Reads the whole file, without a UTF-8 byte-order mark; NULL when it can't be read. */
static char *read_file(const char *path, long *len)
{
    FILE *f = fopen(path, "rb");
    char *text;
    if (f == NULL)
        return NULL;
    fseek(f, 0, SEEK_END);
    *len = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(*len + 1);
    *len = (long)fread(text, 1, *len, f);
    text[*len] = '\0';
    fclose(f);
    if (*len >= 3 && memcmp(text, "\xEF\xBB\xBF", 3) == 0) {
        memmove(text, text + 3, *len - 2);
        *len -= 3;
    }
    return text;
}

/* Points *start and *end at the trimmed part of [from, to). */
static void trim(const char *from, const char *to, const char **start, const char **end)
{
    while (from < to && (*from == ' ' || *from == '\t'))
        from++;
    while (to > from && (to[-1] == ' ' || to[-1] == '\t' || to[-1] == '\r'))
        to--;
    *start = from;
    *end = to;
}

static int same(const char *from, const char *to, const char *name)
{
    size_t n = (size_t)(to - from);
    return strlen(name) == n && strncasecmp(from, name, n) == 0;
}

/* Is the line [from, to) the header of section? Sets *is_header for any header. */
static int is_section(const char *from, const char *to, const char *section, int *is_header)
{
    const char *s, *e, *close;
    trim(from, to, &s, &e);
    *is_header = s < e && *s == '[' && (close = memchr(s, ']', e - s)) != NULL;
    if (!*is_header)
        return 0;
    trim(s + 1, close, &s, &e);
    return same(s, e, section);
}

/* Is the line [from, to) key=... ? Sets *value to what follows the '='. */
static int is_key(const char *from, const char *to, const char *key, const char **value)
{
    const char *eq = memchr(from, '=', to - from), *s, *e;
    if (eq == NULL)
        return 0;
    trim(from, eq, &s, &e);
    *value = eq + 1;
    return same(s, e, key);
}

/*
 * Finds key in section. On a hit, *line and *line_end bound its line. *insert is where a new key
 * goes: after the section's last non-blank line, or NULL when there is no such section.
 */
static int find_key(const char *text, const char *section, const char *key,
                    const char **line, const char **line_end, const char **insert)
{
    const char *p = text, *end, *value, *s, *e;
    int in_section = 0, header;
    *insert = NULL;
    while (*p != '\0') {
        end = strchr(p, '\n');
        if (end == NULL)
            end = p + strlen(p);
        if (is_section(p, end, section, &header)) {
            in_section = 1;
            *insert = *end ? end + 1 : end;
        } else if (header) {
            if (in_section)
                break;
        } else if (in_section) {
            if (is_key(p, end, key, &value)) {
                *line = p;
                *line_end = end;
                return 1;
            }
            trim(p, end, &s, &e);
            if (s < e)
                *insert = *end ? end + 1 : end;
        }
        p = *end ? end + 1 : end;
    }
    return 0;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *path)
{
    long len;
    char *text = read_file(path, &len);
    const char *line, *line_end, *insert, *value = def ? def : "", *value_end;
    int n;
    if (text != NULL && find_key(text, section, key, &line, &line_end, &insert)) {
        is_key(line, line_end, key, &value);
        trim(value, line_end, &value, &value_end);
    } else {
        value_end = value + strlen(value);
    }
    if (size <= 0) {
        free(text);
        return 0;
    }
    n = (int)(value_end - value);
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    free(text);
    return n;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *path)
{
    long len = 0;
    char *text = read_file(path, &len);
    const char *line, *line_end, *insert;
    FILE *f;
    if (text == NULL)
        text = calloc(1, 1);
    f = fopen(path, "wb");
    if (f == NULL) {
        free(text);
        return 0;
    }
    if (find_key(text, section, key, &line, &line_end, &insert)) {
        if (line_end > line && line_end[-1] == '\r')
            line_end--;
        fwrite(text, 1, line - text, f);
        fprintf(f, "%s=%s", key, value);
        fputs(line_end, f);
    } else if (insert != NULL) {
        fwrite(text, 1, insert - text, f);
        if (insert > text && insert[-1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(insert, f);
    } else {
        fputs(text, f);
        if (len > 0 && text[len - 1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    free(text);
    return fclose(f) == 0;
}
