/* Stand-in for kernel32.dll's INI reading (GetPrivateProfileString, GetPrivateProfileInt), which
 * Windows has and this machine lacks. Built as libkernel32.so beside AutoSender.exe, where Mono
 * finds the Declare "kernel32". Files are read as Shift_JIS (CP932), as on Japanese Windows;
 * strings come in and go back as UTF-8. */
#include <ctype.h>
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* The file as UTF-8, or NULL when it can't be read. The path may use backslashes. */
static char *read_ini(const char *path)
{
    char *unix_path = strdup(path), *p, *sjis, *utf8, *in, *out;
    size_t len, inleft, outleft;
    FILE *f;
    iconv_t cd;

    for (p = unix_path; *p; p++)
        if (*p == '\\')
            *p = '/';
    f = fopen(unix_path, "rb");
    free(unix_path);
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    len = ftell(f);
    fseek(f, 0, SEEK_SET);
    sjis = malloc(len + 1);
    len = fread(sjis, 1, len, f);
    fclose(f);
    utf8 = calloc(len * 3 + 1, 1);
    in = sjis, out = utf8, inleft = len, outleft = len * 3;
    cd = iconv_open("UTF-8", "CP932");
    iconv(cd, &in, &inleft, &out, &outleft);
    iconv_close(cd);
    free(sjis);
    return utf8;
}

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (*s && isspace((unsigned char)*s))
        s++;
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* The value of key in section, or NULL; sections and keys match without regard to case. */
static char *find_value(char *text, const char *section, const char *key)
{
    char *line, *save = NULL, *eq, *close;
    int in_section = 0;

    for (line = strtok_r(text, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save)) {
        line = trim(line);
        if (*line == '[' && (close = strchr(line, ']'))) {
            *close = '\0';
            in_section = strcasecmp(trim(line + 1), section) == 0;
        } else if (in_section && *line != ';' && (eq = strchr(line, '='))) {
            *eq = '\0';
            if (strcasecmp(trim(line), key) == 0)
                return trim(eq + 1);
        }
    }
    return NULL;
}

unsigned int GetPrivateProfileString(const char *section, const char *key, const char *def,
                                     char *buffer, unsigned int size, const char *path)
{
    char *text = read_ini(path);
    const char *value = text ? find_value(text, section, key) : NULL;
    size_t len;

    if (!value)
        value = def ? def : "";
    len = strlen(value);
    if (len > size - 1) {
        len = size - 1;
        while (len > 0 && ((unsigned char)value[len] & 0xC0) == 0x80)
            len--; /* cut on a whole UTF-8 character */
    }
    memcpy(buffer, value, len);
    buffer[len] = '\0';
    free(text);
    return (unsigned int)len;
}

unsigned int GetPrivateProfileInt(const char *section, const char *key, int def, const char *path)
{
    char *text = read_ini(path);
    const char *value = text ? find_value(text, section, key) : NULL;
    int result = value ? atoi(value) : def;

    if (result < 0)
        result = 0; /* as on Windows, a negative value reads as 0 */

    free(text);
    return (unsigned int)result;
}
