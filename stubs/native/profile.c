/* Stand-in for the profile (INI file) functions of the Windows kernel32.dll, which does not load here:
   GetPrivateProfileStringW reads the value of a key in a section of an INI file, or gives the default.
   Strings come and go as UTF-16, as Windows passes them; the file is read as UTF-8 (its BOM skipped), and
   backslashes in its path are taken as slashes. Programs map kernel32's entry to this library with a dllmap. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *to_utf8(const uint16_t *w)
{
    size_t n = 0, i = 0;
    char *s, *o;
    if (w == NULL)
        return NULL;
    while (w[n])
        n++;
    s = o = malloc(n * 4 + 1);
    for (i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80)
            *o++ = (char)c;
        else if (c < 0x800) {
            *o++ = (char)(0xC0 | (c >> 6));
            *o++ = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            *o++ = (char)(0xE0 | (c >> 12));
            *o++ = (char)(0x80 | ((c >> 6) & 0x3F));
            *o++ = (char)(0x80 | (c & 0x3F));
        } else {
            *o++ = (char)(0xF0 | (c >> 18));
            *o++ = (char)(0x80 | ((c >> 12) & 0x3F));
            *o++ = (char)(0x80 | ((c >> 6) & 0x3F));
            *o++ = (char)(0x80 | (c & 0x3F));
        }
    }
    *o = 0;
    return s;
}

/* Writes text into out as UTF-16, at most cap - 1 units and a NUL; gives the units written. */
static uint32_t from_utf8(const unsigned char *s, uint16_t *out, uint32_t cap)
{
    uint32_t n = 0;
    while (*s && n + 1 < cap) {
        uint32_t c = *s++;
        if (c >= 0xF0 && s[0] && s[1] && s[2]) {
            c = ((c & 0x07) << 18) | ((s[0] & 0x3F) << 12) | ((s[1] & 0x3F) << 6) | (s[2] & 0x3F);
            s += 3;
        } else if (c >= 0xE0 && s[0] && s[1]) {
            c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F);
            s += 2;
        } else if (c >= 0xC0 && s[0]) {
            c = ((c & 0x1F) << 6) | (s[0] & 0x3F);
            s += 1;
        }
        if (c >= 0x10000) {
            if (n + 2 >= cap)
                break;
            c -= 0x10000;
            out[n++] = (uint16_t)(0xD800 + (c >> 10));
            out[n++] = (uint16_t)(0xDC00 + (c & 0x3FF));
        } else
            out[n++] = (uint16_t)c;
    }
    out[n] = 0;
    return n;
}

static char *trim(char *s)
{
    char *e;
    while (*s == ' ' || *s == '\t')
        s++;
    e = s + strlen(s);
    while (e > s && (e[-1] == ' ' || e[-1] == '\t' || e[-1] == '\r' || e[-1] == '\n'))
        *--e = 0;
    return s;
}

int GetPrivateProfileStringW(const uint16_t *section, const uint16_t *key, const uint16_t *fallback,
                             uint16_t *result, uint32_t size, const uint16_t *file)
{
    char *sec = to_utf8(section), *name = to_utf8(key), *path = to_utf8(file), *p;
    char line[4096], *value = NULL;
    int inside = 0, first = 1;
    uint32_t n = 0;
    FILE *fp = NULL;

    if (path != NULL) {
        for (p = path; *p; p++)
            if (*p == '\\')
                *p = '/';
        fp = fopen(path, "r");
    }
    if (fp != NULL && sec != NULL && name != NULL) {
        while (value == NULL && fgets(line, sizeof line, fp)) {
            p = line;
            if (first && (unsigned char)p[0] == 0xEF && (unsigned char)p[1] == 0xBB && (unsigned char)p[2] == 0xBF)
                p += 3;
            first = 0;
            p = trim(p);
            if (*p == '[') {
                char *end = strchr(p, ']');
                if (end != NULL) {
                    *end = 0;
                    inside = strcasecmp(trim(p + 1), sec) == 0;
                }
            } else if (inside && *p != ';') {
                char *eq = strchr(p, '=');
                if (eq != NULL) {
                    *eq = 0;
                    if (strcasecmp(trim(p), name) == 0)
                        value = trim(eq + 1);
                }
            }
        }
    }
    if (size > 0 && result != NULL) {
        if (value != NULL)
            n = from_utf8((const unsigned char *)value, result, size);
        else {
            while (fallback != NULL && fallback[n] && n + 1 < size) {
                result[n] = fallback[n];
                n++;
            }
            result[n] = 0;
        }
    }
    if (fp != NULL)
        fclose(fp);
    free(sec);
    free(name);
    free(path);
    return (int)n;
}
