/*
 * STAND-IN for the Windows DLL kernel32, built with gcc as libkernel32.so beside the exe,
 * where Mono finds it for `Lib "kernel32"`. It holds only the functions that TheSweeper calls,
 * in the form that its Declare statements pass them:
 *  - GetPrivateProfileStringA / WritePrivateProfileStringA: a real ini reader and writer
 *    (clsINIFile); a "\" in a file name stands for "/".
 *  - OpenProcess / GetExitCodeProcess / CloseHandle (waitForProcess): the handle is the
 *    process id, and the exit code reads STILL_ACTIVE (259) while /proc shows the process
 *    alive.
 *  - GetACP / MultiByteToWideChar / WideCharToMultiByte (mdlUnicode): real conversions,
 *    handed on to iconv. The ANSI code page is 1252, a Western Windows system's.
 */
#include <errno.h>
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define STILL_ACTIVE 259
#define ANSI_CODE_PAGE 1252

/* ---------------------------------------------------------------- ini files */

/* Reads a whole file into a NUL-terminated buffer; a missing file reads as empty. */
static char *read_file(const char *file_name, char *path, size_t path_size)
{
    size_t i, size = 0, got;
    char *text;
    FILE *f;

    snprintf(path, path_size, "%s", file_name);
    for (i = 0; path[i]; i++)
        if (path[i] == '\\')
            path[i] = '/';
    text = malloc(1);
    if (!text)
        return NULL;
    f = fopen(path, "rb");
    if (f) {
        char chunk[4096];
        while ((got = fread(chunk, 1, sizeof chunk, f)) > 0) {
            char *more = realloc(text, size + got + 1);
            if (!more) {
                free(text);
                fclose(f);
                return NULL;
            }
            text = more;
            memcpy(text + size, chunk, got);
            size += got;
        }
        fclose(f);
    }
    text[size] = '\0';
    return text;
}

/* Trims spaces and tabs from both ends of [*start, *end). */
static void trim(const char **start, const char **end)
{
    while (*start < *end && (**start == ' ' || **start == '\t'))
        (*start)++;
    while (*end > *start && ((*end)[-1] == ' ' || (*end)[-1] == '\t' || (*end)[-1] == '\r'))
        (*end)--;
}

static int same(const char *start, const char *end, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(end - start) == n && strncasecmp(start, name, n) == 0;
}

/*
 * Looks at one line. Returns 1 for a section header (its name in *name), 2 for a key line (its
 * key in *name and its value in *value), 0 for anything else.
 */
static int parse_line(const char *line, const char *eol, const char **name, const char **name_end,
                      const char **value, const char **value_end)
{
    const char *s = line, *e = eol, *eq;

    trim(&s, &e);
    if (s < e && *s == '[') {
        const char *close = memchr(s, ']', e - s);
        if (!close)
            return 0;
        *name = s + 1;
        *name_end = close;
        trim(name, name_end);
        return 1;
    }
    if (s < e && *s == ';')
        return 0;
    eq = memchr(s, '=', e - s);
    if (!eq)
        return 0;
    *name = s;
    *name_end = eq;
    trim(name, name_end);
    *value = eq + 1;
    *value_end = e;
    trim(value, value_end);
    return 2;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *returned, int size, const char *file_name)
{
    char path[4096];
    char *text = read_file(file_name, path, sizeof path);
    const char *line, *eol, *name, *name_end, *value = NULL, *value_end = NULL;
    int in_section = 0, found = 0, n;

    if (!returned || size <= 0)
        return 0;
    if (text && section && key) {
        for (line = text; *line && !found; line = *eol ? eol + 1 : eol) {
            eol = strchr(line, '\n');
            if (!eol)
                eol = line + strlen(line);
            switch (parse_line(line, eol, &name, &name_end, &value, &value_end)) {
            case 1:
                in_section = same(name, name_end, section);
                break;
            case 2:
                found = in_section && same(name, name_end, key);
                break;
            }
        }
    }
    if (!found) {
        value = def ? def : "";
        value_end = value + strlen(value);
    }
    n = (int)(value_end - value);
    if (n > size - 1)
        n = size - 1;
    memcpy(returned, value, n);
    returned[n] = '\0';
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file_name)
{
    char path[4096];
    char *text = read_file(file_name, path, sizeof path);
    const char *line, *eol, *next, *name, *name_end, *v, *v_end;
    const char *key_line = NULL, *key_next = NULL, *insert_at = NULL;
    int in_section = 0, section_seen = 0, ok;
    FILE *f;

    if (!text || !section || !key || !value) {
        free(text);
        return 0;
    }
    /* Find the key's line in the section, or where a new key goes: after the section's last
     * key line, else right after its header. */
    for (line = text; *line && !key_line; line = next) {
        eol = strchr(line, '\n');
        next = eol ? eol + 1 : line + strlen(line);
        if (!eol)
            eol = next;
        switch (parse_line(line, eol, &name, &name_end, &v, &v_end)) {
        case 1:
            in_section = same(name, name_end, section);
            if (in_section && !section_seen) {
                section_seen = 1;
                insert_at = next;
            }
            break;
        case 2:
            if (in_section) {
                insert_at = next;
                if (same(name, name_end, key)) {
                    key_line = line;
                    key_next = next;
                }
            }
            break;
        }
    }
    f = fopen(path, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    if (key_line) {
        fwrite(text, 1, key_line - text, f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(key_next, f);
    } else if (section_seen) {
        fwrite(text, 1, insert_at - text, f);
        if (insert_at > text && insert_at[-1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(insert_at, f);
    } else {
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    ok = fclose(f) == 0;
    free(text);
    return ok;
}

/* ---------------------------------------------------------------- processes */

int OpenProcess(int desired_access, int inherit_handle, int process_id)
{
    char path[64];
    FILE *f;

    (void)desired_access;
    (void)inherit_handle;
    snprintf(path, sizeof path, "/proc/%d/stat", process_id);
    f = fopen(path, "r");
    if (!f)
        return 0;
    fclose(f);
    return process_id;
}

int GetExitCodeProcess(int process, int *exit_code)
{
    char path[64], line[512], *state;
    FILE *f;

    if (process <= 0 || !exit_code)
        return 0;
    /* A process that is gone, or dead and waiting to be reaped, has ended; its exit code
     * cannot be read from /proc, so it reads 0. */
    *exit_code = 0;
    snprintf(path, sizeof path, "/proc/%d/stat", process);
    f = fopen(path, "r");
    if (!f)
        return 1;
    if (fgets(line, sizeof line, f) && (state = strrchr(line, ')')) && state[1] == ' ' &&
        state[2] != 'Z' && state[2] != 'X')
        *exit_code = STILL_ACTIVE;
    fclose(f);
    return 1;
}

int CloseHandle(int object)
{
    return object > 0;
}

/* ---------------------------------------------------------------- code pages */

int GetACP(void)
{
    return ANSI_CODE_PAGE;
}

static const char *code_page_name(int code_page, char *name, size_t size)
{
    if (code_page == 0)
        code_page = ANSI_CODE_PAGE;
    if (code_page == 65001)
        return "UTF-8";
    snprintf(name, size, "CP%d", code_page);
    return name;
}

/*
 * Converts in_size bytes with iconv. Where a character cannot be converted, `replacement` (of
 * rep_size bytes) is written and `skip` input bytes are passed over. Returns the bytes written,
 * or -1 when the code page is unknown.
 */
static long convert(const char *from, const char *to, const char *in, size_t in_size, char *out,
                    size_t out_size, const char *replacement, size_t rep_size, size_t skip,
                    int *used_replacement)
{
    iconv_t cd = iconv_open(to, from);
    char *in_p = (char *)in, *out_p = out;
    size_t in_left = in_size, out_left = out_size;

    if (cd == (iconv_t)-1)
        return -1;
    while (in_left > 0) {
        if (iconv(cd, &in_p, &in_left, &out_p, &out_left) != (size_t)-1)
            break;
        if ((errno != EILSEQ && errno != EINVAL) || out_left < rep_size)
            break;
        memcpy(out_p, replacement, rep_size);
        out_p += rep_size;
        out_left -= rep_size;
        if (skip > in_left)
            skip = in_left;
        in_p += skip;
        in_left -= skip;
        if (used_replacement)
            *used_replacement = 1;
    }
    iconv(cd, NULL, NULL, &out_p, &out_left);
    iconv_close(cd);
    return (long)(out_p - out);
}

int MultiByteToWideChar(int code_page, int flags, const char *multi_byte, int multi_byte_size,
                        uint16_t *wide, int wide_size)
{
    char name[32];
    const char replacement[2] = {(char)0xFD, (char)0xFF}; /* U+FFFD */
    size_t in_size;
    char *out;
    long n;

    (void)flags;
    if (!multi_byte)
        return 0;
    in_size = multi_byte_size < 0 ? strlen(multi_byte) + 1 : (size_t)multi_byte_size;
    out = malloc(in_size * 4 + 4);
    if (!out)
        return 0;
    n = convert(code_page_name(code_page, name, sizeof name), "UTF-16LE", multi_byte, in_size,
                out, in_size * 4 + 4, replacement, 2, 1, NULL);
    if (n < 0 || (wide_size > 0 && n / 2 > wide_size)) {
        free(out);
        return 0;
    }
    if (wide_size > 0 && wide)
        memcpy(wide, out, n);
    free(out);
    return (int)(n / 2);
}

int WideCharToMultiByte(int code_page, int flags, const uint16_t *wide, int wide_size,
                        char *multi_byte, int multi_byte_size, const char *default_char,
                        int *used_default_char)
{
    char name[32];
    size_t in_units;
    char *out;
    long n;

    (void)flags;
    if (!wide)
        return 0;
    if (wide_size < 0)
        for (in_units = 0, wide_size = 1; wide[in_units]; in_units++)
            wide_size++;
    out = malloc((size_t)wide_size * 4 + 4);
    if (!out)
        return 0;
    if (used_default_char)
        *used_default_char = 0;
    n = convert("UTF-16LE", code_page_name(code_page, name, sizeof name), (const char *)wide,
                (size_t)wide_size * 2, out, (size_t)wide_size * 4 + 4,
                default_char ? default_char : "?", 1, 2, used_default_char);
    if (n < 0 || (multi_byte_size > 0 && n > multi_byte_size)) {
        free(out);
        return 0;
    }
    if (multi_byte_size > 0 && multi_byte)
        memcpy(multi_byte, out, n);
    free(out);
    return (int)n;
}
