/* Stand-in for the device's native rich-edit control RichEdCt.dll: no window is drawn, each control
 * is a text buffer (UTF-16, paragraphs end with '\r') with a selection. Selection, replace, cut, copy
 * and paste, find, length, the line queries, word and sentence starts, and save/read of plain text
 * (UTF-8) and RTF files are computed from that buffer. Character formats are accepted and not kept.
 * A handle is 0x60000000 + n; a call with an unknown handle answers -1. File names are device paths:
 * a backslash is read as '/'. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <wctype.h>

#define RBASE 0x60000000
#define NED 1024

typedef uint16_t wc;
typedef struct { wc *t; int len, cap, s1, s2, limit; } ed;
typedef int (*sentence_fn)(const char *word);

static ed *eds[NED];
static wc *clip; static int cliplen;
static wc *selbuf;

static ed *get(intptr_t h)
{
    h = (int32_t)h;
    return h > RBASE && h <= RBASE + NED ? eds[h - RBASE - 1] : NULL;
}

/* UTF-8 to UTF-16, with "\r\n" and "\n" made '\r'; the result is malloc'ed. */
static wc *from8(const char *s, int n, int *out)
{
    wc *w = malloc((n + 1) * sizeof(wc));
    int k = 0;
    for (int i = 0; i < n;) {
        unsigned c = (unsigned char)s[i++], extra = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (extra) c &= 0x3F >> extra;
        while (extra-- && i < n) c = (c << 6) | ((unsigned char)s[i++] & 0x3F);
        if (c == '\n' && k && w[k - 1] == '\r') continue;
        if (c == '\n') c = '\r';
        if (c >= 0x10000) { c -= 0x10000; w[k++] = 0xD800 | (c >> 10); c = 0xDC00 | (c & 0x3FF); }
        w[k++] = (wc)c;
    }
    *out = k;
    return w;
}

static void put8(FILE *f, const wc *w, int n)
{
    for (int i = 0; i < n; i++) {
        unsigned c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c == '\r') fputs("\r\n", f);
        else if (c < 0x80) fputc(c, f);
        else if (c < 0x800) fprintf(f, "%c%c", 0xC0 | c >> 6, 0x80 | (c & 0x3F));
        else if (c < 0x10000) fprintf(f, "%c%c%c", 0xE0 | c >> 12, 0x80 | ((c >> 6) & 0x3F), 0x80 | (c & 0x3F));
        else fprintf(f, "%c%c%c%c", 0xF0 | c >> 18, 0x80 | ((c >> 12) & 0x3F), 0x80 | ((c >> 6) & 0x3F), 0x80 | (c & 0x3F));
    }
}

static void order(ed *e, int *a, int *b) { *a = e->s1 < e->s2 ? e->s1 : e->s2; *b = e->s1 < e->s2 ? e->s2 : e->s1; }

/* Replaces the selection with w[0..n), as far as the text limit allows; the caret follows it. */
static void replace(ed *e, const wc *w, int n)
{
    int a, b;
    order(e, &a, &b);
    if (e->limit > 0 && e->len - (b - a) + n > e->limit) n = e->limit - (e->len - (b - a));
    if (n < 0) n = 0;
    if (e->len - (b - a) + n + 1 > e->cap) {
        e->cap = e->len - (b - a) + n + 64;
        e->t = realloc(e->t, e->cap * sizeof(wc));
    }
    memmove(e->t + a + n, e->t + b, (e->len - b) * sizeof(wc));
    memcpy(e->t + a, w, n * sizeof(wc));
    e->len += n - (b - a);
    e->s1 = e->s2 = a + n;
}

intptr_t createRichWindow(intptr_t parent, int left, int top, int width, int height)
{
    for (int i = 0; i < NED; i++)
        if (!eds[i]) {
            eds[i] = calloc(1, sizeof(ed));
            return RBASE + i + 1;
        }
    return 0;
}

int destroyRichWindow(intptr_t h)
{
    ed *e = get(h);
    if (!e) return 0;
    free(e->t);
    free(e);
    eds[(int32_t)h - RBASE - 1] = NULL;
    return 1;
}

int get_instance_cnt(void)
{
    int n = 0;
    for (int i = 0; i < NED; i++) n += eds[i] != NULL;
    return n;
}

void init(void) {}
void terminate(void) {}

int setsel(intptr_t h, int p1, int p2)
{
    ed *e = get(h);
    if (!e) return -1;
    if (p1 < 0) { e->s1 = e->s2 = e->s2 < e->s1 ? e->s2 : e->s1; return 1; }
    e->s1 = p1 > e->len ? e->len : p1;
    e->s2 = p2 < 0 || p2 > e->len ? e->len : p2;
    return 1;
}

int getsel(intptr_t h, int *p1, int *p2)
{
    ed *e = get(h);
    if (!e) return -1;
    order(e, p1, p2);
    return 1;
}

int get_text_length(intptr_t h) { ed *e = get(h); return e ? e->len : -1; }

int set_limit_text(intptr_t h, int limit) { ed *e = get(h); if (!e) return -1; e->limit = limit; return 1; }

int set_charformat_ex(intptr_t h, int effects, int mask, int size, int offset, const char *font, int area)
{
    return get(h) ? 1 : -1;
}

void replace_sel_text(intptr_t h, const char *text)
{
    ed *e = get(h);
    int n;
    if (!e || !text) return;
    wc *w = from8(text, strlen(text), &n);
    replace(e, w, n);
    free(w);
}

int copy_sel_text(intptr_t h)
{
    ed *e = get(h);
    int a, b;
    if (!e) return -1;
    order(e, &a, &b);
    free(clip);
    clip = malloc((b - a + 1) * sizeof(wc));
    memcpy(clip, e->t + a, (b - a) * sizeof(wc));
    cliplen = b - a;
    return 1;
}

int clear_sel_text(intptr_t h) { ed *e = get(h); if (!e) return -1; replace(e, NULL, 0); return 1; }

int cut_sel_text(intptr_t h) { return copy_sel_text(h) < 0 ? -1 : clear_sel_text(h); }

int paste(intptr_t h) { ed *e = get(h); if (!e) return -1; replace(e, clip, cliplen); return 1; }

/* The selected text as UTF-16, valid until FlushBuffer. */
wc *getseltext_b(intptr_t h)
{
    ed *e = get(h);
    int a, b;
    if (!e) return NULL;
    order(e, &a, &b);
    free(selbuf);
    selbuf = calloc(b - a + 1, sizeof(wc));
    memcpy(selbuf, e->t + a, (b - a) * sizeof(wc));
    return selbuf;
}

void FlushBuffer(void) { free(selbuf); selbuf = NULL; }

static int isword(wc c) { return iswalnum(c) || c == '_'; }

/* Finds text between first and last (-1: the end), forwards or backwards; a match is selected. */
int find(intptr_t h, const char *text, int first, int last, int backwards, int case_sensitive, int whole_words)
{
    ed *e = get(h);
    int n;
    if (!e || !text) return -1;
    wc *w = from8(text, strlen(text), &n);
    if (last < 0 || last > e->len) last = e->len;
    if (first < 0) first = 0;
    int lo = first < last ? first : last, hi = first < last ? last : first, found = -1;
    for (int p = lo; n && p + n <= hi; p++) {
        int k = 0;
        while (k < n && (case_sensitive ? e->t[p + k] == w[k] : towlower(e->t[p + k]) == towlower(w[k]))) k++;
        if (k < n) continue;
        if (whole_words && ((p > 0 && isword(e->t[p - 1])) || (p + n < e->len && isword(e->t[p + n])))) continue;
        found = p;
        if (!backwards) break;
    }
    free(w);
    if (found >= 0) { e->s1 = found; e->s2 = found + n; }
    return found;
}

/* The start of the word left of pos, or of the next word right of it. */
int find_word_start(intptr_t h, int pos, int left, int stop_at_changes)
{
    ed *e = get(h);
    if (!e) return -1;
    int p = pos < 0 ? e->s1 : pos > e->len ? e->len : pos;
    if (left) {
        while (p > 0 && !isword(e->t[p - 1])) p--;
        while (p > 0 && isword(e->t[p - 1])) p--;
    } else {
        while (p < e->len && isword(e->t[p])) p++;
        while (p < e->len && !isword(e->t[p])) p++;
    }
    return p;
}

/* Whether the word t[a..b) ends a sentence: a paragraph end does; a word ending in . ! or ? does when
 * the partner's function (if given) agrees. */
static int ends_sentence(ed *e, int a, int b, sentence_fn fn)
{
    if (b < e->len && e->t[b] == '\r') return 1;
    int k = b;
    while (k > a && strchr("\"')]", e->t[k - 1] < 0x80 ? e->t[k - 1] : 'x')) k--;
    if (k == a || !strchr(".!?", e->t[k - 1] < 0x80 ? e->t[k - 1] : 'x')) return 0;
    if (!fn) return 1;
    FILE *m;
    char *word = NULL;
    size_t size;
    m = open_memstream(&word, &size);
    put8(m, e->t + a, b - a);
    fclose(m);
    int r = fn(word) != 0;
    free(word);
    return r;
}

/* The start of the sentence left of pos, or of the next sentence right of it. */
int find_sentence_start(intptr_t h, int pos, int left, sentence_fn fn)
{
    ed *e = get(h);
    if (!e) return -1;
    int p = pos < 0 ? e->s1 : pos > e->len ? e->len : pos, start = 0, best = left ? 0 : e->len, i = 0;
    while (start < e->len && iswspace(e->t[start])) start++;
    for (;;) {
        if (left ? start >= p : start > p) break;
        if (left) best = start;
        while (i < e->len && iswspace(e->t[i])) i++;
        if (i >= e->len) break;
        int a = i;
        while (i < e->len && !iswspace(e->t[i])) i++;
        if (ends_sentence(e, a, i, fn)) {
            start = i;
            while (start < e->len && iswspace(e->t[start])) start++;
        }
    }
    return left ? best : (start > p ? start : e->len);
}

static int line_of(ed *e, int pos)
{
    int n = 0;
    for (int i = 0; i < pos && i < e->len; i++) n += e->t[i] == '\r';
    return n;
}

int linefromchar(intptr_t h, int pos) { ed *e = get(h); return e ? line_of(e, pos < 0 ? e->s1 : pos) : -1; }

/* The first character of a line (-1: the caret's line); -1 past the last line. */
int firstcharinline(intptr_t h, int line)
{
    ed *e = get(h);
    if (!e) return -1;
    if (line < 0) line = line_of(e, e->s1);
    int i = 0;
    for (int n = 0; n < line; n++) {
        while (i < e->len && e->t[i] != '\r') i++;
        if (i >= e->len) return -1;
        i++;
    }
    return i;
}

/* The length of the line that holds pos (-1: the caret's line), without its paragraph end. */
int linelength(intptr_t h, int pos)
{
    ed *e = get(h);
    if (!e) return -1;
    int a = firstcharinline(h, line_of(e, pos < 0 ? e->s1 : pos)), b = a;
    while (b < e->len && e->t[b] != '\r') b++;
    return b - a;
}

static FILE *openpath(const char *fname, const char *mode)
{
    char *p = strdup(fname);
    for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    FILE *f = fopen(p, mode);
    free(p);
    return f;
}

int save_file(intptr_t h, const char *fname, int rtf, int selection)
{
    ed *e = get(h);
    int a = 0, b;
    if (!e) return -1;
    b = e->len;
    if (selection) order(e, &a, &b);
    FILE *f = fname ? openpath(fname, "wb") : NULL;
    if (!f) return 0;
    if (!rtf) put8(f, e->t + a, b - a);
    else {
        fputs("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Tahoma;}}\\f0 ", f);
        for (int i = a; i < b; i++) {
            wc c = e->t[i];
            if (c == '\r') fputs("\\par\n", f);
            else if (c == '\t') fputs("\\tab ", f);
            else if (c == '\\' || c == '{' || c == '}') fprintf(f, "\\%c", c);
            else if (c < 0x80) fputc(c, f);
            else fprintf(f, "\\u%d?", (int16_t)c);
        }
        fputs("}\n", f);
    }
    return fclose(f) == 0;
}

/* The text of an RTF file: groups of fonts, colours, styles, info, pictures and \* are skipped. */
static wc *rtf_text(const char *s, int n, int *out)
{
    static const char *skip[] = { "fonttbl", "colortbl", "stylesheet", "info", "pict", "*", NULL };
    wc *w = malloc((n + 1) * sizeof(wc));
    int k = 0, i = 0;
    while (i < n) {
        char c = s[i++];
        if (c == '{' || c == '}' || c == '\r' || c == '\n') {
            if (c == '{' && i < n && s[i] == '\\') {
                char word[16] = "";
                int j = i + 1, m = 0;
                while (j < n && m < 15 && (isalpha((unsigned char)s[j]) || (m == 0 && s[j] == '*'))) word[m++] = s[j++];
                for (const char **d = skip; *d; d++)
                    if (!strcmp(word, *d))
                        for (int depth = 1; i < n && depth; i++) {
                            if (s[i] == '\\') i++;
                            else depth += (s[i] == '{') - (s[i] == '}');
                        }
            }
            continue;
        }
        if (c != '\\') { w[k++] = (unsigned char)c; continue; }
        if (i < n && strchr("\\{}", s[i])) { w[k++] = s[i++]; continue; }
        if (i + 2 < n && s[i] == '\'') {
            char hex[3] = { s[i + 1], s[i + 2], 0 };
            w[k++] = (wc)strtol(hex, NULL, 16);
            i += 3;
            continue;
        }
        char word[32];
        int m = 0;
        while (i < n && isalpha((unsigned char)s[i]) && m < 31) word[m++] = s[i++];
        word[m] = 0;
        long num = strtol(s + i, NULL, 10);
        while (i < n && (s[i] == '-' || isdigit((unsigned char)s[i]))) i++;
        if (i < n && s[i] == ' ') i++;
        if (!strcmp(word, "par") || !strcmp(word, "line")) w[k++] = '\r';
        else if (!strcmp(word, "tab")) w[k++] = '\t';
        else if (!strcmp(word, "u")) {
            w[k++] = (wc)(num < 0 ? num + 65536 : num);
            if (i < n && s[i] != '\\' && s[i] != '{' && s[i] != '}') i++;
        }
    }
    *out = k;
    return w;
}

int read_file(intptr_t h, const char *fname, int rtf, int insert)
{
    ed *e = get(h);
    if (!e) return -1;
    FILE *f = fname ? openpath(fname, "rb") : NULL;
    if (!f) return 0;
    char *s = NULL;
    size_t size = 0, n = 0;
    for (size_t got = 1; got;) {
        s = realloc(s, size += 65536);
        n += got = fread(s + n, 1, size - n, f);
    }
    fclose(f);
    int skip = n >= 3 && !memcmp(s, "\xEF\xBB\xBF", 3) ? 3 : 0, len;
    wc *w = rtf ? rtf_text(s, n, &len) : from8(s + skip, n - skip, &len);
    if (!insert) { e->s1 = 0; e->s2 = e->len; }
    replace(e, w, len);
    if (!insert) e->s1 = e->s2 = 0;
    free(w);
    free(s);
    return 1;
}

/* rtf_params: SF_RTF (2) reads or writes RTF, else plain text. */
int save_file_ex(intptr_t h, const char *fname, int rtf_params, int selection) { return save_file(h, fname, (rtf_params & 2) != 0, selection); }
int read_file_ex(intptr_t h, const char *fname, int rtf_params, int insert) { return read_file(h, fname, (rtf_params & 2) != 0, insert); }
