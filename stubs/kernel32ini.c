/* Stand-in for the two Kernel32 functions that Module1.vb declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA. Mono maps "Kernel32.dll"
 * to this library through the dllmap in src/App.config. It reads and writes ini files
 * the way Windows does: sections and keys match without regard to case, a missing key
 * gives the default, the return value counts the characters copied, and a write
 * creates the file, the section or the key it needs. '\' is taken as a path separator. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAXLINE 4096

static void unix_path(const char *in, char *out, size_t n)
{
    size_t i;
    for (i = 0; in[i] && i < n - 1; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* "[name]" gives name, anything else NULL. Works on a copy of the line. */
static char *section_of(const char *line, char *buf)
{
    char *s, *e;
    strcpy(buf, line);
    s = trim(buf);
    if (*s != '[' || !(e = strchr(s, ']'))) return NULL;
    *e = 0;
    return trim(s + 1);
}

/* "key=value" gives key and value, anything else NULL. Works on a copy of the line. */
static char *key_of(const char *line, char *buf, char **value)
{
    char *eq;
    strcpy(buf, line);
    if (!(eq = strchr(buf, '='))) return NULL;
    *eq = 0;
    *value = trim(eq + 1);
    return trim(buf);
}

static unsigned copy_out(const char *src, char *dst, unsigned size)
{
    size_t n = strlen(src);
    if (size == 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(dst, src, n);
    dst[n] = 0;
    return (unsigned)n;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                  char *ret, unsigned size, const char *file)
{
    char path[MAXLINE], line[MAXLINE], buf[MAXLINE], found[MAXLINE];
    FILE *f;
    int in = 0, hit = 0;

    unix_path(file, path, sizeof path);
    if ((f = fopen(path, "r")) != NULL) {
        while (!hit && fgets(line, sizeof line, f)) {
            char *name, *value;
            line[strcspn(line, "\r\n")] = 0;
            if ((name = section_of(line, buf)) != NULL)
                in = strcasecmp(name, app) == 0;
            else if (in && (name = key_of(line, buf, &value)) != NULL && strcasecmp(name, key) == 0) {
                size_t n = strlen(value);
                /* a value in matching quotes is given without them */
                if (n >= 2 && (value[0] == '"' || value[0] == '\'') && value[n - 1] == value[0]) {
                    value[n - 1] = 0;
                    value++;
                }
                strcpy(found, value);
                hit = 1;
            }
        }
        fclose(f);
    }
    if (!hit) {
        snprintf(found, sizeof found, "%s", def ? def : "");
        trim(found);
    }
    return copy_out(found, ret, size);
}

/* A NULL key drops the section, a NULL string drops the key. Returns 0 on failure. */
int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    char path[MAXLINE], line[MAXLINE], buf[MAXLINE];
    char *out = NULL;
    size_t len = 0, cap = 0;
    FILE *f;
    int in = 0, seen_section = 0, done = 0;

#define PUT(s) do { size_t l_ = strlen(s); \
        if (len + l_ + 1 > cap) { cap = (len + l_ + 1) * 2; out = realloc(out, cap); } \
        memcpy(out + len, s, l_ + 1); len += l_; } while (0)

    if (!app || !file) return 0;
    unix_path(file, path, sizeof path);
    PUT("");
    if ((f = fopen(path, "r")) != NULL) {
        while (fgets(line, sizeof line, f)) {
            char *name, *value;
            line[strcspn(line, "\r\n")] = 0;
            if ((name = section_of(line, buf)) != NULL) {
                if (in && !done && key && str) {   /* key not in the section: add it at its end */
                    snprintf(buf, sizeof buf, "%s=%s\r\n", key, str);
                    PUT(buf);
                    done = 1;
                }
                in = strcasecmp(name, app) == 0;
                if (in) seen_section = 1;
                if (in && !key) continue;
            } else if (in) {
                if (!key) continue;
                if (!done && (name = key_of(line, buf, &value)) != NULL && strcasecmp(name, key) == 0) {
                    done = 1;
                    if (!str) continue;
                    snprintf(buf, sizeof buf, "%s=%s", key, str);
                    PUT(buf);
                    PUT("\r\n");
                    continue;
                }
            }
            PUT(line);
            PUT("\r\n");
        }
        fclose(f);
    }
    if (key && str && !done) {
        if (!seen_section) {
            snprintf(buf, sizeof buf, "[%s]\r\n", app);
            PUT(buf);
        }
        snprintf(buf, sizeof buf, "%s=%s\r\n", key, str);
        PUT(buf);
    }
    if ((f = fopen(path, "w")) == NULL) { free(out); return 0; }
    fwrite(out, 1, len, f);
    fclose(f);
    free(out);
    return 1;
#undef PUT
}
