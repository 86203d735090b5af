/*
 * Stand-in for the Windows profile API of kernel32.dll (GetPrivateProfileString and
 * WritePrivateProfileString), built as libKernel32.so so that the mod's
 * `Declare Auto Function ... Lib "Kernel32"` statements resolve when it runs under Mono on
 * Linux. Mono marshals Auto/Ansi strings as UTF-8 char*, so these are the "A" entry points;
 * both the plain and the A-suffixed names are exported. Sizes and counts are in bytes.
 *
 * As on Windows: section and key names match case-insensitively, blanks around names and
 * values are trimmed, a value in matching quotes loses them, lines starting with ';' are
 * comments, the first matching section/key wins, and a missing file, section or key gives the
 * default. Writing creates the file, the section or the key, or replaces the key's line in
 * place, keeping the rest of the file byte for byte; it fails (returns 0) when the file cannot
 * be created, e.g. because a directory along the path is missing.
 *
 * Paths may be written the Windows way (".\Scripts\TRace.ini"): backslashes become '/', so a
 * leading ".\" is relative to the current directory. A bare file name is also taken relative
 * to the current directory (Windows would look in the Windows directory).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *p)
{
    char *s = strdup(p), *c;
    for (c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

/* Whole file, NUL-terminated; NULL when it cannot be read. */
static char *read_file(const char *path, size_t *len)
{
    FILE *f = fopen(path, "rb");
    char *buf;
    long n;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    if (n < 0) n = 0;
    buf = malloc(n + 1);
    *len = fread(buf, 1, n, f);
    buf[*len] = 0;
    fclose(f);
    return buf;
}

static int blank(char c) { return c == ' ' || c == '\t'; }

static void trim(const char **b, const char **e)
{
    while (*b < *e && blank(**b)) (*b)++;
    while (*e > *b && (blank((*e)[-1]) || (*e)[-1] == '\r')) (*e)--;
}

static int same(const char *b, const char *e, const char *name)
{
    const char *nb = name, *ne = name + strlen(name);
    trim(&nb, &ne);
    return (size_t)(e - b) == (size_t)(ne - nb) && strncasecmp(b, nb, e - b) == 0;
}

/* One line of the file: [b,e) without its line break, next = start of the following line. */
struct line { const char *b, *e, *next; };

static int next_line(const char **p, const char *end, struct line *l)
{
    if (*p >= end) return 0;
    l->b = *p;
    l->e = memchr(*p, '\n', end - *p);
    if (!l->e) l->e = end;
    l->next = l->e < end ? l->e + 1 : end;
    if (l->e > l->b && l->e[-1] == '\r') l->e--;
    *p = l->next;
    return 1;
}

enum { BLANK, COMMENT, SECTION, KEY };

/* Sets [nb,ne) to the section or key name and [vb,ve) to the value. */
static int parse(const struct line *l, const char **nb, const char **ne, const char **vb, const char **ve)
{
    const char *b = l->b, *e = l->e, *q;
    trim(&b, &e);
    if (b == e) return BLANK;
    if (*b == ';') return COMMENT;
    if (*b == '[') {
        *nb = b + 1;
        q = memchr(*nb, ']', e - *nb);
        *ne = q ? q : e;
        trim(nb, ne);
        return SECTION;
    }
    q = memchr(b, '=', e - b);
    *nb = b; *ne = q ? q : e;
    *vb = q ? q + 1 : e; *ve = e;
    trim(nb, ne);
    trim(vb, ve);
    return KEY;
}

/* Where a section and a key sit in the file (pointers into data, NULL when absent). */
struct place {
    const char *sec;      /* start of the section's header line */
    const char *last;     /* end (after the line break) of the section's last non-blank line */
    struct line key;      /* the key's line, when key_found */
    int key_found;
    const char *vb, *ve;  /* the key's value */
};

static void locate(const char *data, size_t len, const char *app, const char *key, struct place *pl)
{
    const char *p = data, *end = data + len, *nb, *ne, *vb, *ve;
    struct line l;
    int in = 0, t;
    memset(pl, 0, sizeof *pl);
    while (next_line(&p, end, &l)) {
        t = parse(&l, &nb, &ne, &vb, &ve);
        if (t == SECTION) {
            if (in) return;
            if (!pl->sec && same(nb, ne, app)) { in = 1; pl->sec = l.b; pl->last = l.next; }
            continue;
        }
        if (!in) continue;
        if (t != BLANK) pl->last = l.next;
        if (t == KEY && !pl->key_found && same(nb, ne, key)) {
            pl->key = l; pl->key_found = 1; pl->vb = vb; pl->ve = ve;
        }
    }
}

static int copy_out(char *out, int size, const char *b, size_t n)
{
    if ((size_t)size - 1 < n) n = size - 1;
    memcpy(out, b, n);
    out[n] = 0;
    return (int)n;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *out, int size, const char *file)
{
    char *path, *data = NULL;
    size_t len = 0;
    const char *db, *de;
    struct place pl;
    int r;
    if (!out || size <= 0) return 0;
    if (file) {
        path = unix_path(file);
        data = read_file(path, &len);
        free(path);
    }
    if (data && app && key) {
        locate(data, len, app, key, &pl);
        if (pl.key_found) {
            db = pl.vb; de = pl.ve;
            if (de - db >= 2 && (*db == '"' || *db == '\'') && de[-1] == *db) { db++; de--; }
            r = copy_out(out, size, db, de - db);
            free(data);
            return r;
        }
        free(data);
    }
    if (!def) def = "";
    db = def; de = def + strlen(def);
    while (de > db && blank(de[-1])) de--;   /* Windows drops trailing blanks of the default */
    return copy_out(out, size, db, de - db);
}

int GetPrivateProfileString(const char *app, const char *key, const char *def,
                            char *out, int size, const char *file)
{
    return GetPrivateProfileStringA(app, key, def, out, size, file);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char *path, *data, *text;
    const char *nl, *cut_b, *cut_e, *kb, *ke, *vb, *ve;
    size_t len = 0, tlen;
    struct place pl;
    FILE *f;
    int ok;
    if (!app || !key || !file) return 0;
    path = unix_path(file);
    data = read_file(path, &len);
    if (!data) data = calloc(1, 1);
    /* New lines follow the file's own line breaks; a new file gets the Windows ones. */
    nl = strstr(data, "\r\n") || !strchr(data, '\n') ? "\r\n" : "\n";
    locate(data, len, app, key, &pl);

    kb = key ? key : ""; ke = kb + strlen(kb); trim(&kb, &ke);
    vb = value ? value : ""; ve = vb + strlen(vb); trim(&vb, &ve);
    text = malloc(strlen(app) + (ke - kb) + (ve - vb) + 16);
    text[0] = 0;
    cut_b = cut_e = data + len;                     /* by default: append at the end */

    if (pl.key_found) {                       /* replace the key's line, keep its break */
        cut_b = pl.key.b; cut_e = pl.key.e;
        sprintf(text, "%.*s=%.*s", (int)(ke - kb), kb, (int)(ve - vb), vb);
    } else {
        if (pl.sec) cut_b = cut_e = pl.last;         /* after the section's last line */
        tlen = 0;
        if (cut_b > data && cut_b[-1] != '\n') tlen += sprintf(text, "%s", nl);
        if (!pl.sec) tlen += sprintf(text + tlen, "[%s]%s", app, nl);
        sprintf(text + tlen, "%.*s=%.*s%s", (int)(ke - kb), kb, (int)(ve - vb), vb, nl);
    }

    if (cut_b == cut_e && !text[0]) {              /* nothing to change */
        free(text); free(data); free(path);
        return 1;
    }
    f = fopen(path, "wb");
    ok = f != NULL;
    if (f) {
        fwrite(data, 1, cut_b - data, f);
        fwrite(text, 1, strlen(text), f);
        fwrite(cut_e, 1, data + len - cut_e, f);
        ok = fclose(f) == 0;
    }
    free(text);
    free(data);
    free(path);
    return ok;
}

int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file)
{
    return WritePrivateProfileStringA(app, key, value, file);
}
