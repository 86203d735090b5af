/*
 * Stand-in for the MCI string interface of winmm.dll (mciSendStringA), built as libwinmm.so
 * so that the mod's `Declare ... Lib "winmm.dll" Alias "mciSendStringA"` resolves when it runs
 * under Mono on Linux. It stands for a sound device that plays silently: per alias it keeps the
 * file's length in milliseconds (from the WAV header: data bytes * 1000 / byte rate; 0 for
 * anything that is not a RIFF/WAVE file) and a position that advances with wall-clock time
 * while playing, is clamped to the length (playback stops at the end), freezes on pause and
 * stop, and is set by seek.
 *
 * Commands (verbs and keywords case-insensitive, as in MCI):
 *   open "file" alias A   close A   play A   pause A   resume A   stop A
 *   seek A to start|N   set A time format milliseconds   status A length|position
 * Returns 0 on success, an MCIERR_* code otherwise (e.g. 275 file not found, 289 alias
 * already open, 263 unknown alias).
 *
 * Replies: the digits (or word) are written at the start of the return buffer, at most
 * uReturnLength-1 bytes. The rest of the text the buffer already held (a VB caller passes
 * Space(128)) is overwritten with spaces up to its old NUL, so no NUL lands inside the caller's
 * string and `reply.Trim()` parses. Nothing past the old string end or uReturnLength is touched.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define MCIERR_INVALID_DEVICE_NAME   263
#define MCIERR_UNRECOGNIZED_KEYWORD  259
#define MCIERR_UNRECOGNIZED_COMMAND  261
#define MCIERR_BAD_INTEGER           270
#define MCIERR_MISSING_PARAMETER     273
#define MCIERR_FILE_NOT_FOUND        275
#define MCIERR_DUPLICATE_ALIAS       289
#define MCIERR_BAD_TIME_FORMAT       293
#define MCIERR_OUT_OF_MEMORY         264

enum { STOPPED, PLAYING, PAUSED };

struct device {
    int used, mode;
    char alias[256];
    double length, pos, since; /* ms; since = clock when pos was last brought up to date */
};

static struct device devices[64];

static double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

static unsigned le32(const unsigned char *b) { return b[0] | b[1] << 8 | b[2] << 16 | (unsigned)b[3] << 24; }

/* Length in ms from the RIFF/WAVE header; -1 when the file cannot be opened. */
static double wav_length(const char *path)
{
    FILE *f = fopen(path, "rb");
    unsigned char h[12], c[8], fmt[16];
    unsigned size, rate = 0, data = 0;
    if (!f) return -1;
    if (fread(h, 1, 12, f) == 12 && !memcmp(h, "RIFF", 4) && !memcmp(h + 8, "WAVE", 4)) {
        while (fread(c, 1, 8, f) == 8) {
            size = le32(c + 4);
            if (!memcmp(c, "fmt ", 4) && size >= 16) {
                if (fread(fmt, 1, 16, f) != 16) break;
                rate = le32(fmt + 8);                  /* byte rate */
                size -= 16;
            } else if (!memcmp(c, "data", 4)) {
                data = size;
                break;
            }
            if (fseek(f, size + (size & 1), SEEK_CUR)) break;
        }
    }
    fclose(f);
    return rate ? data * 1000.0 / rate : 0;
}

/* Brings the position up to date with the clock. */
static void update(struct device *d)
{
    double t = now_ms();
    if (d->mode == PLAYING) {
        d->pos += t - d->since;
        if (d->pos >= d->length) {
            d->pos = d->length;
            d->mode = STOPPED;
        }
    }
    d->since = t;
}

static struct device *find(const char *alias)
{
    int i;
    for (i = 0; i < 64; i++)
        if (devices[i].used && !strcasecmp(devices[i].alias, alias)) return &devices[i];
    return NULL;
}

static void reply(char *ret, unsigned len, const char *text)
{
    size_t n, old;
    if (!ret || !len) return;
    old = strlen(ret);
    n = strlen(text);
    if (n > len - 1) n = len - 1;
    memcpy(ret, text, n);
    if (old > n) memset(ret + n, ' ', old - n); /* keeps the old NUL at ret[old] */
    else ret[n] = 0;
}

/* Splits the command into words; a word in double quotes may contain spaces. */
static int split(char *s, char **w, int max)
{
    int n = 0;
    while (n < max) {
        while (*s == ' ' || *s == '\t') s++;
        if (!*s) break;
        if (*s == '"') {
            w[n++] = ++s;
            while (*s && *s != '"') s++;
        } else {
            w[n++] = s;
            while (*s && *s != ' ' && *s != '\t') s++;
        }
        if (*s) *s++ = 0;
    }
    return n;
}

static int number(const char *s, double *v)
{
    char *e;
    long n = strtol(s, &e, 10);
    if (e == s || *e || n < 0) return 0;
    *v = n;
    return 1;
}

static double clamp(double v, double len) { return v > len ? len : v; }

static int command(char **w, int n, char *ret, unsigned len)
{
    struct device *d;
    char buf[32], *path, *c;
    const char *alias;
    double v;
    int i;

    if (!strcasecmp(w[0], "open")) {
        if (n < 2) return MCIERR_MISSING_PARAMETER;
        alias = w[1];
        for (i = 2; i + 1 < n; i++)
            if (!strcasecmp(w[i], "alias")) alias = w[++i];
        if (find(alias)) return MCIERR_DUPLICATE_ALIAS;
        for (d = devices; d < devices + 64 && d->used; d++) ;
        if (d == devices + 64 || strlen(alias) >= sizeof d->alias) return MCIERR_OUT_OF_MEMORY;
        path = strdup(w[1]);
        for (c = path; *c; c++)
            if (*c == '\\') *c = '/';
        v = wav_length(path);
        free(path);
        if (v < 0) return MCIERR_FILE_NOT_FOUND;
        memset(d, 0, sizeof *d);
        d->used = 1;
        d->length = v;
        strcpy(d->alias, alias);
        sprintf(buf, "%d", (int)(d - devices) + 1);   /* the device id */
        reply(ret, len, buf);
        return 0;
    }

    if (n < 2) return MCIERR_MISSING_PARAMETER;
    d = find(w[1]);
    if (!d) return MCIERR_INVALID_DEVICE_NAME;
    update(d);

    if (!strcasecmp(w[0], "close")) {
        d->used = 0;
    } else if (!strcasecmp(w[0], "play")) {
        d->mode = PLAYING;
        update(d);                               /* at the end already: stops there */
    } else if (!strcasecmp(w[0], "pause")) {
        if (d->mode == PLAYING) d->mode = PAUSED;
    } else if (!strcasecmp(w[0], "resume")) {
        if (d->mode == PAUSED) d->mode = PLAYING;
    } else if (!strcasecmp(w[0], "stop")) {
        d->mode = STOPPED;
    } else if (!strcasecmp(w[0], "seek")) {
        if (n < 4 || strcasecmp(w[2], "to")) return MCIERR_MISSING_PARAMETER;
        if (!strcasecmp(w[3], "start")) v = 0;
        else if (!number(w[3], &v)) return MCIERR_BAD_INTEGER;
        d->pos = clamp(v, d->length);
        d->mode = STOPPED;
    } else if (!strcasecmp(w[0], "set")) {
        if (n >= 5 && !strcasecmp(w[2], "time") && !strcasecmp(w[3], "format")
            && strcasecmp(w[4], "milliseconds"))
            return MCIERR_BAD_TIME_FORMAT;     /* only milliseconds; other settings are ignored */
    } else if (!strcasecmp(w[0], "status")) {
        if (n < 3) return MCIERR_MISSING_PARAMETER;
        if (!strcasecmp(w[2], "length")) sprintf(buf, "%ld", (long)d->length);
        else if (!strcasecmp(w[2], "position")) sprintf(buf, "%ld", (long)d->pos);
        else return MCIERR_UNRECOGNIZED_KEYWORD;
        reply(ret, len, buf);
    } else {
        return MCIERR_UNRECOGNIZED_COMMAND;
    }
    return 0;
}

int mciSendStringA(const char *cmd, char *ret, unsigned len, int hwnd)
{
    char *s, *w[32];
    int n, r;
    (void)hwnd;
    if (!cmd) return MCIERR_MISSING_PARAMETER;
    s = strdup(cmd);
    n = split(s, w, 32);
    r = n ? command(w, n, ret, len) : MCIERR_UNRECOGNIZED_COMMAND;
    free(s);
    return r;
}

int mciSendString(const char *cmd, char *ret, unsigned len, int hwnd)
{
    return mciSendStringA(cmd, ret, len, hwnd);
}
