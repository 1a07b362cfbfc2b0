/*
 * kernel32.c - stand-in for the Windows INI profile functions of kernel32.dll
 * that modLogFile (ReadIniFile, WriteIniFile) calls, so the program can run
 * outside Windows. Under Mono, the dllmap in App.config sends "kernel32.dll"
 * to libkernel32.so built from this file:
 *
 *     gcc -shared -fPIC -O2 -Wall -o libkernel32.so kernel32.c
 *
 * Only GetPrivateProfileStringA and WritePrivateProfileStringA are provided.
 * Sections and keys match without regard to ASCII case; spaces and tabs
 * around keys and values are ignored; lines other than "[section]" and
 * "key=value" (blank lines, ';' or '#' comments) are skipped when reading and
 * kept byte for byte when writing. A '\' in a file name is a path separator.
 */

#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* A line of the file: text is [start, end), the next line begins at next. */
struct line {
    size_t start, end, next;
};

/* Copy of path with '\' turned into '/'; the caller frees it. The SComm
   stand-in, built with this file, uses it too. */
char *unix_path(const char *path)
{
    char *p = strdup(path);
    char *c;

    if (p)
        for (c = p; *c; c++)
            if (*c == '\\')
                *c = '/';
    return p;
}

/* Read the whole file into a malloc'd buffer. Returns NULL on failure, with
   errno set (ENOENT when the file does not exist). */
static char *read_file(const char *path, size_t *len)
{
    FILE *f = fopen(path, "rb");
    char *data = NULL, *grown;
    size_t cap = 0, n = 0, got;

    if (!f)
        return NULL;
    for (;;) {
        if (n == cap) {
            cap = cap ? cap * 2 : 4096;
            grown = realloc(data, cap);
            if (!grown) {
                free(data);
                fclose(f);
                errno = ENOMEM;
                return NULL;
            }
            data = grown;
        }
        got = fread(data + n, 1, cap - n, f);
        n += got;
        if (got == 0)
            break;
    }
    if (ferror(f)) {
        free(data);
        fclose(f);
        errno = EIO;
        return NULL;
    }
    fclose(f);
    *len = n;
    return data;
}

/* Split off the line that begins at pos; its text excludes "\n" or "\r\n". */
static void next_line(const char *data, size_t len, size_t pos, struct line *ln)
{
    const char *nl = memchr(data + pos, '\n', len - pos);

    ln->start = pos;
    if (nl) {
        ln->end = (size_t)(nl - data);
        ln->next = ln->end + 1;
        if (ln->end > pos && data[ln->end - 1] == '\r')
            ln->end--;
    } else {
        ln->end = len;
        ln->next = len;
    }
}

static int is_blank(char c)
{
    return c == ' ' || c == '\t' || c == '\r';
}

/* Narrow [*s, *e) to drop blanks at both ends. */
static void trim(const char *data, size_t *s, size_t *e)
{
    while (*s < *e && is_blank(data[*s]))
        (*s)++;
    while (*e > *s && is_blank(data[*e - 1]))
        (*e)--;
}

/* Does data[s, e) equal name, ignoring ASCII case? */
static int same_name(const char *data, size_t s, size_t e, const char *name)
{
    size_t n = strlen(name);

    return e - s == n && strncasecmp(data + s, name, n) == 0;
}

/* If the line is "[name]", set *s, *e to the trimmed name and return 1. */
static int section_name(const char *data, const struct line *ln, size_t *s, size_t *e)
{
    size_t a = ln->start, b = ln->end;
    const char *close;

    trim(data, &a, &b);
    if (a == b || data[a] != '[')
        return 0;
    close = memchr(data + a + 1, ']', b - a - 1);
    if (!close)
        return 0;
    *s = a + 1;
    *e = (size_t)(close - data);
    trim(data, s, e);
    return 1;
}

/* If the line is "key=value", set the trimmed key and value bounds and
   return 1. Comments and lines without '=' return 0. */
static int key_value(const char *data, const struct line *ln,
                     size_t *ks, size_t *ke, size_t *vs, size_t *ve)
{
    size_t a = ln->start, b = ln->end;
    const char *eq;

    trim(data, &a, &b);
    if (a == b || data[a] == ';' || data[a] == '#')
        return 0;
    eq = memchr(data + a, '=', b - a);
    if (!eq)
        return 0;
    *ks = a;
    *ke = (size_t)(eq - data);
    *vs = *ke + 1;
    *ve = b;
    trim(data, ks, ke);
    trim(data, vs, ve);
    return 1;
}

/* Copy n bytes of src into buffer as a NUL-terminated string that fits in
   size bytes; return the number of bytes copied. */
static int copy_out(char *buffer, int size, const char *src, size_t n)
{
    if (!buffer || size <= 0)
        return 0;
    if (n > (size_t)size - 1)
        n = (size_t)size - 1;
    memcpy(buffer, src, n);
    buffer[n] = '\0';
    return (int)n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char *path, *data;
    size_t len = 0, pos, s, e, vs, ve;
    struct line ln;
    int in_section = 0, n;

    if (!def)
        def = "";
    if (!section || !key || !file)
        return copy_out(buffer, size, def, strlen(def));
    path = unix_path(file);
    data = path ? read_file(path, &len) : NULL;
    free(path);
    if (!data)
        return copy_out(buffer, size, def, strlen(def));

    for (pos = 0; pos < len; pos = ln.next) {
        next_line(data, len, pos, &ln);
        if (section_name(data, &ln, &s, &e)) {
            in_section = same_name(data, s, e, section);
        } else if (in_section && key_value(data, &ln, &s, &e, &vs, &ve) &&
                   same_name(data, s, e, key)) {
            if (ve - vs >= 2 && data[vs] == '"' && data[ve - 1] == '"') {
                vs++;
                ve--;
            }
            n = copy_out(buffer, size, data + vs, ve - vs);
            free(data);
            return n;
        }
    }
    free(data);
    return copy_out(buffer, size, def, strlen(def));
}

/* Append n bytes to the output buffer (which is allocated large enough). */
static void put(char *out, size_t *n, const char *src, size_t len)
{
    memcpy(out + *n, src, len);
    *n += len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *path, *data, *out;
    const char *eol = "\n";
    size_t len = 0, pos, s, e, vs, ve, n = 0;
    struct line ln;
    int in_section = 0, found_section = 0, found_key = 0, eol_seen = 0, err, ok;
    /* First matching section: [sec_start, sec_end), with last_end just past
       its last non-blank line. The key's line is [key_start, key_next). */
    size_t sec_start = 0, sec_end = 0, last_end = 0;
    size_t key_start = 0, key_end = 0, key_next = 0;
    FILE *f;

    if (!section || !file)
        return 0;
    path = unix_path(file);
    if (!path)
        return 0;
    data = read_file(path, &len);
    if (!data) {
        err = errno;
        if (err != ENOENT || !key || !value) {
            free(path);
            return err == ENOENT;       /* nothing to delete in a missing file */
        }
        data = strdup("");
        if (!data) {
            free(path);
            return 0;
        }
    }

    for (pos = 0; pos < len; pos = ln.next) {
        next_line(data, len, pos, &ln);
        if (!eol_seen && ln.next > ln.end) {  /* the file's first line end */
            eol = ln.next - ln.end == 2 ? "\r\n" : "\n";
            eol_seen = 1;
        }
        if (section_name(data, &ln, &s, &e)) {
            if (in_section) {
                sec_end = ln.start;
                in_section = 0;
            }
            if (!found_section && same_name(data, s, e, section)) {
                found_section = in_section = 1;
                sec_start = ln.start;
                last_end = ln.next;
            }
        } else if (in_section) {
            s = ln.start;
            e = ln.end;
            trim(data, &s, &e);
            if (s < e)
                last_end = ln.next;
            if (!found_key && key && key_value(data, &ln, &s, &e, &vs, &ve) &&
                same_name(data, s, e, key)) {
                found_key = 1;
                key_start = ln.start;
                key_end = ln.end;
                key_next = ln.next;
            }
        }
    }
    if (in_section)
        sec_end = len;

    /* Deleting something that is not there changes nothing. */
    if ((!key && !found_section) || (key && !value && !found_key)) {
        free(data);
        free(path);
        return 1;
    }

    out = malloc(len + strlen(section) + (key ? strlen(key) : 0) +
                 (value ? strlen(value) : 0) + 16);
    if (!out) {
        free(data);
        free(path);
        return 0;
    }
    if (!key) {                         /* delete the section */
        put(out, &n, data, sec_start);
        put(out, &n, data + sec_end, len - sec_end);
    } else if (!value) {                /* delete the key */
        put(out, &n, data, key_start);
        put(out, &n, data + key_next, len - key_next);
    } else if (found_key) {             /* replace the key's line */
        put(out, &n, data, key_start);
        put(out, &n, key, strlen(key));
        put(out, &n, "=", 1);
        put(out, &n, value, strlen(value));
        put(out, &n, data + key_end, len - key_end);
    } else if (found_section) {         /* add the key at the section's end */
        put(out, &n, data, last_end);
        if (last_end > 0 && data[last_end - 1] != '\n')
            put(out, &n, eol, strlen(eol));
        put(out, &n, key, strlen(key));
        put(out, &n, "=", 1);
        put(out, &n, value, strlen(value));
        put(out, &n, eol, strlen(eol));
        put(out, &n, data + last_end, len - last_end);
    } else {                            /* append a new section */
        put(out, &n, data, len);
        if (len > 0 && data[len - 1] != '\n')
            put(out, &n, eol, strlen(eol));
        put(out, &n, "[", 1);
        put(out, &n, section, strlen(section));
        put(out, &n, "]", 1);
        put(out, &n, eol, strlen(eol));
        put(out, &n, key, strlen(key));
        put(out, &n, "=", 1);
        put(out, &n, value, strlen(value));
        put(out, &n, eol, strlen(eol));
    }

    f = fopen(path, "wb");
    ok = f != NULL;
    if (f) {
        if (fwrite(out, 1, n, f) != n)
            ok = 0;
        if (fclose(f) != 0)
            ok = 0;
    }
    free(out);
    free(data);
    free(path);
    return ok;
}
