/* Stand-in for kernel32's GetPrivateProfileString, which Mono cannot reach here (it maps
   kernel32.dll to __Internal, so this library is preloaded). It reads the named INI file for
   real: the file is Shift-JIS (code page 932) and is handed back as UTF-8, as Mono marshals
   strings. Sections and keys match without regard to case, lines starting with ';' are
   comments, values are trimmed, a missing file, section or key gives the default, and the
   answer is cut to the buffer size. Backslashes in the path are taken as '/'. */
#include <ctype.h>
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *read_utf8(const char *name)
{
    char path[4096], *raw, *out, *in, *op;
    size_t len, inleft, outleft;
    FILE *f;
    iconv_t cd;

    snprintf(path, sizeof path, "%s", name);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    if (!(f = fopen(path, "rb"))) return NULL;
    fseek(f, 0, SEEK_END);
    len = (size_t)ftell(f);
    fseek(f, 0, SEEK_SET);
    raw = malloc(len + 1);
    len = fread(raw, 1, len, f);
    fclose(f);
    out = calloc(len * 3 + 1, 1);
    cd = iconv_open("UTF-8", "CP932");
    in = raw; inleft = len; op = out; outleft = len * 3;
    if (cd == (iconv_t)-1 || iconv(cd, &in, &inleft, &op, &outleft) == (size_t)-1)
        memcpy(out, raw, len);              /* not Shift-JIS: take the bytes as they are */
    if (cd != (iconv_t)-1) iconv_close(cd);
    free(raw);
    return out;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

static unsigned int put(char *dst, unsigned int size, const char *src)
{
    size_t n = strlen(src);
    if (size == 0) return 0;
    if (n > size - 1) {
        n = size - 1;
        while (n > 0 && ((unsigned char)src[n] & 0xC0) == 0x80) n--;   /* keep whole characters */
    }
    memcpy(dst, src, n);
    dst[n] = '\0';
    return (unsigned int)n;
}

unsigned int GetPrivateProfileString(const char *section, const char *key, const char *def,
                                     char *ret, unsigned int size, const char *file)
{
    char *text = read_utf8(file), *line, *next, *eq, *end;
    int in_section = 0;
    unsigned int n;

    for (line = text; line; line = next) {
        next = strchr(line, '\n');
        if (next) *next++ = '\0';
        line = trim(line);
        if (*line == ';' || *line == '\0') continue;
        if (*line == '[' && (end = strchr(line, ']'))) {
            *end = '\0';
            in_section = strcasecmp(trim(line + 1), section) == 0;
        } else if (in_section && (eq = strchr(line, '='))) {
            *eq = '\0';
            if (strcasecmp(trim(line), key) == 0) {
                n = put(ret, size, trim(eq + 1));
                free(text);
                return n;
            }
        }
    }
    free(text);
    return put(ret, size, def ? def : "");
}
