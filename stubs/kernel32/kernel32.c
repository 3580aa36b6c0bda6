/*
 * Stand-in for the three INI file functions of the Windows KERNEL32.DLL that lib_common declares
 * (GetPrivateProfileString, GetPrivateProfileInt, WritePrivateProfileString), for Mono where
 * there is no Windows API. The dllmap in src/App.config points KERNEL32.DLL here on systems other
 * than Windows. Mono hands the strings over as UTF-8.
 *
 * The file holds [section] lines and key=value lines; names are compared without regard to case
 * and values are trimmed.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* The whole file as a string, or NULL when it cannot be read. */
static char *read_all(const char *file)
{
    FILE *f = fopen(file, "rb");
    if (f == NULL)
        return NULL;
    fseek(f, 0, SEEK_END);
    long len = ftell(f);
    rewind(f);
    char *text = malloc(len + 1);
    size_t got = fread(text, 1, len, f);
    text[got] = '\0';
    fclose(f);
    return text;
}

/* A new copy of the l bytes at s, without the white space around them. */
static char *trimmed(const char *s, size_t l)
{
    while (l > 0 && isspace((unsigned char)*s)) {
        s++;
        l--;
    }
    while (l > 0 && isspace((unsigned char)s[l - 1]))
        l--;
    return strndup(s, l);
}

/* For a trimmed [section] line: whether it names app. */
static int is_section(const char *t, const char *app)
{
    const char *end = strchr(t, ']');
    char *name = trimmed(t + 1, end ? (size_t)(end - t - 1) : strlen(t + 1));
    int same = strcasecmp(name, app) == 0;
    free(name);
    return same;
}

/* For a trimmed key=value line: a new copy of the value when the key is key, else NULL. */
static char *value_of(const char *t, const char *key)
{
    const char *eq = strchr(t, '=');
    if (eq == NULL)
        return NULL;
    char *name = trimmed(t, eq - t);
    char *value = strcasecmp(name, key) == 0 ? trimmed(eq + 1, strlen(eq + 1)) : NULL;
    free(name);
    return value;
}

/* A new copy of the value of key in section app, or NULL when the file or the key is missing. */
static char *lookup(const char *app, const char *key, const char *file)
{
    char *text = read_all(file);
    char *found = NULL;
    int in_section = 0;
    for (char *p = text; p != NULL && *p != '\0' && found == NULL;) {
        size_t l = strcspn(p, "\n");
        char *t = trimmed(p, l);
        if (t[0] == '[')
            in_section = is_section(t, app);
        else if (in_section)
            found = value_of(t, key);
        free(t);
        p += l + (p[l] == '\n');
    }
    free(text);
    return found;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def, char *buf, int size,
                            const char *file)
{
    char *value = lookup(app, key, file);
    const char *s = value ? value : (def ? def : "");
    int len = 0;
    if (size > 0) {
        len = (int)strlen(s) < size - 1 ? (int)strlen(s) : size - 1;
        memcpy(buf, s, len);
        buf[len] = '\0';
    }
    free(value);
    return len;
}

int GetPrivateProfileInt(const char *app, const char *key, int def, const char *file)
{
    char *value = lookup(app, key, file);
    int n = value ? (int)strtol(value, NULL, 10) : def;
    free(value);
    return n;
}

int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file)
{
    char *text = read_all(file);
    char *out = NULL;
    size_t out_len = 0;
    FILE *o = open_memstream(&out, &out_len);
    int in_section = 0, done = 0;
    for (char *p = text; p != NULL && *p != '\0';) {
        size_t l = strcspn(p, "\n");
        char *t = trimmed(p, l);
        char *old = NULL;
        if (t[0] == '[') {
            if (in_section && !done) {
                fprintf(o, "%s=%s\n", key, value);
                done = 1;
            }
            in_section = is_section(t, app);
        } else if (in_section && !done && (old = value_of(t, key)) != NULL) {
            fprintf(o, "%s=%s\n", key, value);
            done = 1;
        }
        if (old == NULL) {
            fwrite(p, 1, l, o);
            fputc('\n', o);
        }
        free(old);
        free(t);
        p += l + (p[l] == '\n');
    }
    if (!done) {
        if (!in_section)
            fprintf(o, "[%s]\n", app);
        fprintf(o, "%s=%s\n", key, value);
    }
    fclose(o);
    free(text);
    FILE *f = fopen(file, "wb");
    int ok = f != NULL && fwrite(out, 1, out_len, f) == out_len;
    if (f != NULL && fclose(f) != 0)
        ok = 0;
    free(out);
    return ok;
}
