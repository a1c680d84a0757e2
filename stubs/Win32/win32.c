/*
 * Stand-in for the Windows DLLs that the two parts call through Declare: kernel32
 * (GetPrivateProfileStringA, WritePrivateProfileStringA, GetTempPathA) and user32 (SetWindowPos).
 * A native DLL can only be stood in for by a native library: this one source is built into
 * libkernel32.so and libuser32.so, which Mono finds through LD_LIBRARY_PATH.
 *
 * Ini files follow the Windows rules: "[section]" and "key=value" lines, a bare file name means
 * the folder named by the environment variable windir, backslashes are path separators, file,
 * section and key names match without regard to case, a read strips one pair of surrounding
 * quotes, a missing file, section or key gives the default.
 *
 * Mono hands each string of a Declare over as UTF-8 and, after the call, copies every string
 * argument back by its length in characters. A string holding non-ASCII text has more bytes than
 * characters, so that copy would stop inside a character ("Partial byte sequence"). Each input
 * string is therefore left, once read, holding the whole characters that fit in as many bytes as
 * it has characters, padded with NUL bytes: what is copied back is always valid UTF-8.
 */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

#define MAX_LINE 4096

static size_t utf8_chars(const char *s)
{
    size_t n = 0;
    for (; *s; s++)
        if (((unsigned char)*s & 0xC0) != 0x80)
            n++;
    return n;
}

/* Leaves an input string so that Mono's copy back by character count holds (see above). */
static void settle_input(char *s)
{
    size_t chars, keep = 0, i = 0;
    if (s == NULL)
        return;
    chars = utf8_chars(s);
    while (s[i]) {
        size_t len = 1;
        while (((unsigned char)s[i + len] & 0xC0) == 0x80)
            len++;
        if (i + len > chars)
            break;
        i += len;
        keep = i;
    }
    memset(s + keep, 0, strlen(s) - keep);
}

/* Copies at most size - 1 bytes, cut at a whole character; returns the characters copied. */
static int copy_out(char *dst, int size, const char *src)
{
    size_t n = 0;
    if (size <= 0)
        return 0;
    while (src[n] && n < (size_t)size - 1) {
        size_t len = 1;
        while (((unsigned char)src[n + len] & 0xC0) == 0x80)
            len++;
        if (n + len > (size_t)size - 1)
            break;
        n += len;
    }
    memcpy(dst, src, n);
    dst[n] = '\0';
    return (int)utf8_chars(dst);
}

/* The file's path: backslashes as "/", a bare name in windir, the name matched without case. */
static void ini_path(const char *name, char *path, size_t size)
{
    char dir[MAX_LINE], *slash, *p;
    DIR *d;
    struct dirent *e;

    if (strchr(name, '\\') == NULL && strchr(name, '/') == NULL)
        snprintf(path, size, "%s/%s", getenv("windir") ? getenv("windir") : ".", name);
    else
        snprintf(path, size, "%s", name);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    slash = strrchr(path, '/');
    if (slash == NULL)
        return;
    snprintf(dir, sizeof dir, "%.*s", (int)(slash - path), path);
    d = opendir(dir[0] ? dir : "/");
    if (d == NULL)
        return;
    while ((e = readdir(d)) != NULL)
        if (strcasecmp(e->d_name, slash + 1) == 0) {
            strcpy(slash + 1, e->d_name);
            break;
        }
    closedir(d);
}

static char *trim(char *s)
{
    char *end;
    while (*s == ' ' || *s == '\t')
        s++;
    end = s + strlen(s);
    while (end > s && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n'))
        *--end = '\0';
    return s;
}

/* "[name]" gives name; any other line gives NULL. */
static char *section_of(char *line)
{
    char *s = trim(line), *end;
    if (*s != '[' || (end = strchr(s, ']')) == NULL)
        return NULL;
    *end = '\0';
    return trim(s + 1);
}

int GetPrivateProfileStringA(char *section, char *key, char *deflt, char *buf, int size, char *file)
{
    char path[MAX_LINE], line[MAX_LINE], *name, *eq, *value;
    const char *found = NULL;
    static char result[MAX_LINE];
    int in_section = 0, n;
    size_t len;
    FILE *f;

    ini_path(file, path, sizeof path);
    f = fopen(path, "r");
    while (f != NULL && found == NULL && fgets(line, sizeof line, f) != NULL) {
        char copy[MAX_LINE];
        strcpy(copy, line);
        if ((name = section_of(copy)) != NULL) {
            in_section = strcasecmp(name, section) == 0;
            continue;
        }
        if (!in_section || (eq = strchr(line, '=')) == NULL)
            continue;
        *eq = '\0';
        if (strcasecmp(trim(line), key) != 0)
            continue;
        value = trim(eq + 1);
        len = strlen(value);
        if (len >= 2 && ((value[0] == '"' && value[len - 1] == '"') || (value[0] == '\'' && value[len - 1] == '\''))) {
            value[len - 1] = '\0';
            value++;
        }
        snprintf(result, sizeof result, "%s", value);
        found = result;
    }
    if (f != NULL)
        fclose(f);
    if (found == NULL) {
        snprintf(result, sizeof result, "%s", deflt ? deflt : "");
        found = result;
    }
    n = copy_out(buf, size, found);
    settle_input(section);
    settle_input(key);
    settle_input(deflt);
    settle_input(file);
    return n;
}

int WritePrivateProfileStringA(char *section, char *key, char *value, char *file)
{
    char path[MAX_LINE], line[MAX_LINE], copy[MAX_LINE], *name, *eq;
    char *out = NULL;
    size_t out_len = 0;
    int in_section = 0, seen_section = 0, written = 0;
    FILE *f, *mem;

    ini_path(file, path, sizeof path);
    mem = open_memstream(&out, &out_len);
    f = fopen(path, "r");
    while (f != NULL && fgets(line, sizeof line, f) != NULL) {
        strcpy(copy, line);
        if ((name = section_of(copy)) != NULL) {
            if (in_section && !written) {
                fprintf(mem, "%s=%s\n", key, value);
                written = 1;
            }
            in_section = strcasecmp(name, section) == 0;
            seen_section |= in_section;
        } else if (in_section && !written && (eq = strchr(copy, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(copy), key) == 0) {
                fprintf(mem, "%s=%s\n", key, value);
                written = 1;
                continue;
            }
        }
        fputs(line, mem);
        if (line[strlen(line) - 1] != '\n')
            fputc('\n', mem);
    }
    if (f != NULL)
        fclose(f);
    if (!written) {
        if (!seen_section)
            fprintf(mem, "[%s]\n", section);
        fprintf(mem, "%s=%s\n", key, value);
    }
    fclose(mem);
    /* The new text goes in whole (a new file renamed over the old), so that a reader in another
       process (the document generator) never sees half a file. */
    snprintf(copy, sizeof copy, "%s.%d.tmp", path, (int)getpid());
    f = fopen(copy, "w");
    if (f != NULL) {
        fwrite(out, 1, out_len, f);
        fclose(f);
        rename(copy, path);
    }
    free(out);
    settle_input(section);
    settle_input(key);
    settle_input(value);
    settle_input(file);
    return f != NULL;
}

int GetTempPathA(int size, char *buf)
{
    char path[MAX_LINE];
    const char *tmp = getenv("TMPDIR");
    snprintf(path, sizeof path, "%s", tmp && *tmp ? tmp : "/tmp");
    if (path[strlen(path) - 1] != '/')
        strcat(path, "/");
    return copy_out(buf, size, path);
}

/* The window manager's part is not rebuilt: the call answers success. */
int SetWindowPos(int hwnd, int after, int x, int y, int cx, int cy, int flags)
{
    return 1;
}
