/* Stand-in for the device's coredll.dll: the registry functions that 017_ProntoLib's Utilities declares
 * (RegOpenKeyEx, RegCreateKeyExW, RegSetValueExW, RegQueryValueEx, RegCloseKey). A key is kept where
 * Mono's Microsoft.Win32.Registry keeps it, so that a value written through one is read through the
 * other: a folder of the key's lowercased name under ~/.mono/registry/CurrentUser (HKEY_CURRENT_USER)
 * or under $MONO_REGISTRY_PATH (default /etc/mono/registry) /LocalMachine, /ClassesRoot or /Users, with
 * its values in values.xml. Key and value names come as UTF-8 (as Mono passes a Declare's String),
 * string data as UTF-16; string values (REG_SZ, REG_EXPAND_SZ) are served. Other files of this folder
 * add the events, devices, message queues, window messages and wave audio. */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_SUPPORTED 50
#define ERROR_MORE_DATA 234
#define REG_SZ 1
#define REG_EXPAND_SZ 2
#define KEYBASE 0x5D000
#define NKEY 64

static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;
static char *keys[NKEY];        /* the folder of each open key */

/* UTF-16 of n units (or up to its zero) as UTF-8 */
static char *utf8(const uint16_t *w, int n)
{
    size_t len = 0;
    while (w && (int)len < n && w[len]) len++;
    char *s = malloc(len * 3 + 1), *p = s;
    for (size_t i = 0; i < len; i++) {
        uint16_t c = w[i];
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = (char)(0xC0 | c >> 6); *p++ = (char)(0x80 | (c & 0x3F)); }
        else { *p++ = (char)(0xE0 | c >> 12); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    }
    *p = 0;
    return s;
}

/* UTF-8 as UTF-16 into out (when not NULL); the number of units */
static size_t utf16(const char *s, uint16_t *out)
{
    const unsigned char *p = (const unsigned char *)s;
    size_t n = 0;
    while (*p) {
        uint32_t c = *p++;
        if (c >= 0xE0 && p[0] && p[1]) { c = (c & 0x0F) << 12 | (p[0] & 0x3F) << 6 | (p[1] & 0x3F); p += 2; }
        else if (c >= 0xC0 && p[0]) { c = (c & 0x1F) << 6 | (p[0] & 0x3F); p++; }
        if (out) out[n] = (uint16_t)c;
        n++;
    }
    return n;
}

/* The folder of a root or open key and its subkey ("a\b"); NULL for an unknown handle. */
static char *folder(intptr_t h, const char *sub)
{
    static const char *roots[] = { "ClassesRoot", "CurrentUser", "LocalMachine", "Users" };
    const char *machine = getenv("MONO_REGISTRY_PATH"), *home = getenv("HOME");
    uint32_t r = (uint32_t)h - 0x80000000u, k = (uint32_t)h - KEYBASE;
    char *path, *s = strdup(sub ? sub : ""), *c = s, *part;
    if (r == 1) { if (asprintf(&path, "%s/.mono/registry/CurrentUser", home ? home : "") < 0) path = NULL; }
    else if (r < 4) { if (asprintf(&path, "%s/%s", machine ? machine : "/etc/mono/registry", roots[r]) < 0) path = NULL; }
    else path = k < NKEY && keys[k] ? strdup(keys[k]) : NULL;
    while (path && (part = strsep(&c, "\\")))
        if (*part) {
            char *longer;
            for (char *l = part; *l; l++) if (*l >= 'A' && *l <= 'Z') *l += 'a' - 'A';
            if (asprintf(&longer, "%s/%s", path, part) < 0) longer = NULL;
            free(path);
            path = longer;
        }
    free(s);
    return path;
}

static int is_folder(const char *path)
{
    struct stat st;
    return !stat(path, &st) && S_ISDIR(st.st_mode);
}

/* Keeps the folder as an open key; called with mx held. */
static int open_key(char *path, intptr_t *result)
{
    for (int i = 0; i < NKEY; i++)
        if (!keys[i]) {
            keys[i] = path;
            *result = KEYBASE + i;
            return ERROR_SUCCESS;
        }
    free(path);
    return ERROR_NOT_SUPPORTED;
}

int RegOpenKeyEx(intptr_t h, const char *sub, int options, int sam, intptr_t *result)
{
    pthread_mutex_lock(&mx);
    char *path = folder(h, sub);
    int r = !path ? ERROR_INVALID_HANDLE : !is_folder(path) ? ERROR_FILE_NOT_FOUND : open_key(path, result);
    if (r == ERROR_FILE_NOT_FOUND) free(path);
    pthread_mutex_unlock(&mx);
    return r;
}

/* disposition: 1 created, 2 opened */
int RegCreateKeyExW(intptr_t h, const char *sub, int reserved, const char *cls, int options, int sam,
                    void *security, intptr_t *result, int *disposition)
{
    pthread_mutex_lock(&mx);
    char *path = folder(h, sub);
    int r = ERROR_INVALID_HANDLE;
    if (path) {
        if (disposition) *disposition = is_folder(path) ? 2 : 1;
        for (char *slash = strchr(path + 1, '/'); slash; slash = strchr(slash + 1, '/')) {
            *slash = 0;
            mkdir(path, 0777);
            *slash = '/';
        }
        mkdir(path, 0777);
        r = is_folder(path) ? open_key(path, result) : ERROR_FILE_NOT_FOUND;
        if (r == ERROR_FILE_NOT_FOUND) free(path);
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int RegCloseKey(intptr_t h)
{
    uint32_t k = (uint32_t)h - KEYBASE;
    pthread_mutex_lock(&mx);
    if (k < NKEY) {
        free(keys[k]);
        keys[k] = NULL;
    }
    pthread_mutex_unlock(&mx);
    return ERROR_SUCCESS;
}

/* ---- values.xml: <values>, then per value <value name="..."\ntype="string">text</value>, </values> ---- */
static const char *entities[][2] = { { "&lt;", "<" }, { "&gt;", ">" }, { "&amp;", "&" }, { "&quot;", "\"" }, { "&apos;", "'" } };

static char *unescape(const char *s, size_t n)
{
    char *out = malloc(n + 1), *p = out;
    for (size_t i = 0; i < n;) {
        int e = 0;
        while (e < 5 && strncmp(s + i, entities[e][0], strlen(entities[e][0]))) e++;
        if (e < 5) { *p++ = entities[e][1][0]; i += strlen(entities[e][0]); }
        else *p++ = s[i++];
    }
    *p = 0;
    return out;
}

static void escape(FILE *f, const char *s)
{
    for (; *s; s++) {
        int e = 0;
        while (e < 5 && *s != entities[e][1][0]) e++;
        if (e < 5) fputs(entities[e][0], f);
        else fputc(*s, f);
    }
}

static char *values_file(const char *dir)
{
    char *file;
    return asprintf(&file, "%s/values.xml", dir) < 0 ? NULL : file;
}

static char *load(const char *dir)
{
    char *file = values_file(dir), *xml = NULL;
    size_t size = 0;
    FILE *f = file ? fopen(file, "r") : NULL, *mem = open_memstream(&xml, &size);
    int c;
    while (f && (c = fgetc(f)) != EOF) fputc(c, mem);
    if (f) fclose(f);
    fclose(mem);
    free(file);
    return xml;
}

/* The entry of the named value, from its "<value" to after its "</value>" line (*end); NULL if absent. */
static char *find_value(char *xml, const char *name, char **end)
{
    for (char *v = strstr(xml, "<value "); v; v = strstr(v + 1, "<value ")) {
        char *n = strstr(v, "name=\""), *close = strstr(v, "</value>");
        if (!n || !close) break;
        n += 6;
        char *plain = unescape(n, strcspn(n, "\""));
        int same = !strcmp(plain, name);
        free(plain);
        if (same) {
            *end = close + 8 + (close[8] == '\n');
            return v;
        }
    }
    return NULL;
}

int RegSetValueExW(intptr_t h, const char *name, int reserved, int type, const uint16_t *data, int size)
{
    if (type != REG_SZ && type != REG_EXPAND_SZ) return ERROR_NOT_SUPPORTED;
    if (!name) name = "";
    pthread_mutex_lock(&mx);
    char *dir = folder(h, NULL), *text = utf8(data, size / 2);
    char *xml = dir ? load(dir) : NULL, *end, *v = xml ? find_value(xml, name, &end) : NULL;
    char *file = dir ? values_file(dir) : NULL;
    FILE *f = file ? fopen(file, "w") : NULL;
    if (f) {
        if (v) memmove(v, end, strlen(end) + 1);
        char *tail = strstr(xml, "</values>");
        if (tail) fwrite(xml, 1, tail - xml, f);
        else fputs("<values>\n", f);
        fputs("<value name=\"", f);
        escape(f, name);
        fprintf(f, "\"\ntype=\"%s\">", type == REG_SZ ? "string" : "expand");
        escape(f, text);
        fputs("</value>\n", f);
        fputs(tail ? tail : "</values>\n", f);
        fclose(f);
    }
    pthread_mutex_unlock(&mx);
    free(dir); free(text); free(xml); free(file);
    return f ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
}

/* *len is the size in bytes with the terminating zero; a null data (also declared as an Integer 0) asks
 * for the size only. */
int RegQueryValueEx(intptr_t h, const char *name, int *reserved, int *type, intptr_t data, int *len)
{
    if (!name) name = "";
    pthread_mutex_lock(&mx);
    char *dir = folder(h, NULL);
    char *xml = dir ? load(dir) : NULL, *end, *v = xml ? find_value(xml, name, &end) : NULL;
    int r = !dir ? ERROR_INVALID_HANDLE : ERROR_FILE_NOT_FOUND;
    if (v) {
        char *t = strstr(v, "type=\""), *gt = strchr(v, '>');
        int kind = t && !strncmp(t + 6, "string\"", 7) ? REG_SZ : t && !strncmp(t + 6, "expand\"", 7) ? REG_EXPAND_SZ : 0;
        r = ERROR_NOT_SUPPORTED;
        if (kind && gt) {
            char *text = unescape(gt + 1, strstr(gt, "</value>") - gt - 1);
            int need = (int)(utf16(text, NULL) + 1) * 2;
            r = ERROR_SUCCESS;
            if (type) *type = kind;
            if ((int32_t)data && *len < need) r = ERROR_MORE_DATA;
            else if ((int32_t)data) ((uint16_t *)data)[utf16(text, (uint16_t *)data)] = 0;
            *len = need;
            free(text);
        }
    }
    pthread_mutex_unlock(&mx);
    free(dir); free(xml);
    return r;
}
