/* Stand-in for Windows' kernel32 profile calls where there is no Windows: the
 * two that ModMain.vb calls through DllImport("kernel32"), GetPrivateProfileString
 * and WritePrivateProfileString, read and write an INI file such as SYSTEM.INI.
 * Mono loads it as libkernel32.so through LD_LIBRARY_PATH and passes UTF-8 strings.
 * Build: gcc -shared -fPIC -o stubs/kernel32/libkernel32.so stubs/kernel32/kernel32.c */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Where a key, or else its section, stands in the text; offsets into it. */
struct spot {
    int section, key;
    size_t after;           /* past the last non-blank line of the section */
    size_t line, line_end;  /* the key's line, without its indent and line break */
    size_t val, val_end;    /* its value, without blanks around it */
};

/* A backslash is a path separator, as on Windows. */
static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

static char *read_file(const char *path, size_t *len)
{
    FILE *f = fopen(path, "rb");
    char *text = NULL;
    long n;
    *len = 0;
    if (!f)
        return NULL;
    if (fseek(f, 0, SEEK_END) == 0 && (n = ftell(f)) >= 0 && fseek(f, 0, SEEK_SET) == 0) {
        text = malloc(n + 1);
        *len = fread(text, 1, n, f);
        text[*len] = '\0';
    }
    fclose(f);
    return text;
}

static void trim(const char *t, size_t *a, size_t *b)
{
    while (*a < *b && isspace((unsigned char)t[*a]))
        (*a)++;
    while (*b > *a && isspace((unsigned char)t[*b - 1]))
        (*b)--;
}

static int same(const char *t, size_t a, size_t b, const char *name)
{
    return strlen(name) == b - a && strncasecmp(t + a, name, b - a) == 0;
}

static struct spot locate(const char *t, size_t len, const char *section, const char *key)
{
    struct spot sp = {0};
    int in = 0;
    size_t pos = 0;
    while (pos < len) {
        const char *nl = memchr(t + pos, '\n', len - pos);
        size_t next = nl ? (size_t)(nl - t) + 1 : len;
        size_t a = pos, b = next, eq;
        trim(t, &a, &b);
        pos = next;
        if (a == b)
            continue;
        if (t[a] == '[') {
            const char *close = memchr(t + a, ']', b - a);
            size_t na = a + 1, nb = close ? (size_t)(close - t) : b;
            trim(t, &na, &nb);
            in = same(t, na, nb, section);
            if (in && !sp.section) {
                sp.section = 1;
                sp.after = next;
            }
            continue;
        }
        if (!in)
            continue;
        sp.after = next;
        for (eq = a; eq < b && t[eq] != '='; eq++)
            ;
        if (eq < b) {
            size_t ka = a, kb = eq, va = eq + 1, vb = b;
            trim(t, &ka, &kb);
            trim(t, &va, &vb);
            if (same(t, ka, kb, key)) {
                sp.key = 1;
                sp.line = a;
                for (sp.line_end = b; t[sp.line_end] == ' ' || t[sp.line_end] == '\t'; sp.line_end++)
                    ;
                sp.val = va;
                sp.val_end = vb;
                return sp;
            }
        }
    }
    return sp;
}

unsigned int GetPrivateProfileString(const char *section, const char *key, const char *def,
                                     char *buf, unsigned int size, const char *file)
{
    char *path = unix_path(file);
    size_t len, n;
    char *text = read_file(path, &len);
    const char *val = def ? def : "";
    struct spot sp = locate(text ? text : "", len, section, key);
    n = strlen(val);
    if (sp.key) {
        val = text + sp.val;
        n = sp.val_end - sp.val;
    }
    if (size == 0)
        n = 0;
    else {
        if (n > size - 1)
            n = size - 1;
        memcpy(buf, val, n);
        buf[n] = '\0';
    }
    free(text);
    free(path);
    return (unsigned int)n;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    char *path = unix_path(file);
    size_t len;
    char *text = read_file(path, &len);
    const char *t = text ? text : "";
    struct spot sp = locate(t, len, section, key);
    FILE *f = fopen(path, "wb");
    int ok = f != NULL;
    free(path);
    if (ok) {
        if (sp.key) {
            fwrite(t, 1, sp.line, f);
            fprintf(f, "%s=%s", key, value);
            fwrite(t + sp.line_end, 1, len - sp.line_end, f);
        } else {
            size_t at = sp.section ? sp.after : len;
            fwrite(t, 1, at, f);
            if (at > 0 && t[at - 1] != '\n')
                fputs("\r\n", f);
            if (!sp.section)
                fprintf(f, "[%s]\r\n", section);
            fprintf(f, "%s=%s\r\n", key, value);
            fwrite(t + at, 1, len - at, f);
        }
        ok = fclose(f) == 0;
    }
    free(text);
    return ok;
}
