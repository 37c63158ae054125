/* Stand-in for AiM's Windows-only reader library (MatLabXRK-2022-64-ReleaseU.dll): a Linux shared
 * library with the functions src/XrkNative.vb declares, reading a plain-text stand-in session file
 * (given the .xrk extension) instead of a real AiM log.
 *
 * The file: first line "XRK STAND-IN"; then "key: value" lines, blank lines skipped:
 *   vehicle: / track: / racer: / championship: / session:   names (session = session type)
 *   date: 2024-05-18 14:03:27                                local start date and time
 *   laps: 0 61.2 122.9                                       lap start times in seconds, lap 0 the out-lap
 *   channel: RPM|rpm|main   (or |gps)                        a channel: name, units, group
 *   12.5 4100                                                a sample of the last channel: seconds, value
 * A lap lasts until the next lap's start, the last one until the session ends: the latest lap start or
 * sample time. Anything else, or a file without the first line, fails open_file with its reason in
 * get_last_open_error. Sample times are served in milliseconds, as the real library serves them.
 * SetDllDirectory is here too, so that kernel32's (mapped here by dllmap) succeeds. */
#define _GNU_SOURCE
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef struct { char *name, *units; int n; double *t, *v; } chan;
typedef struct {
    char *text[5]; /* vehicle, track, racer, championship, session */
    int has_date, tm[9], nlaps, nch[2];
    double *laps, duration;
    chan *ch[2]; /* main, gps */
} session;

static const char *keys[] = {"vehicle", "track", "racer", "championship", "session"};
static session *files[64];
static char err[512];

static void release(session *s) {
    for (int k = 0; k < 5; k++) free(s->text[k]);
    for (int g = 0; g < 2; g++) {
        for (int i = 0; i < s->nch[g]; i++) {
            chan *c = &s->ch[g][i];
            free(c->name); free(c->units); free(c->t); free(c->v);
        }
        free(s->ch[g]);
    }
    free(s->laps); free(s);
}

static const char *parse_line(session *s, char *line, chan **cur) {
    char *val = strchr(line, ':'), *end, extra;
    double t, v;
    if (!val) {
        chan *c = *cur;
        if (!c) return "sample before any channel";
        if (sscanf(line, "%lf %lf %c", &t, &v, &extra) != 2) return "not a sample";
        c->t = realloc(c->t, (c->n + 1) * sizeof(double));
        c->v = realloc(c->v, (c->n + 1) * sizeof(double));
        c->t[c->n] = t * 1000; c->v[c->n++] = v;
        if (t > s->duration) s->duration = t;
        return NULL;
    }
    *val++ = 0;
    while (*val == ' ') val++;
    for (int k = 0; k < 5; k++)
        if (!strcmp(line, keys[k])) { free(s->text[k]); s->text[k] = strdup(val); return NULL; }
    if (!strcmp(line, "date")) {
        struct tm a = {0}, b;
        if (sscanf(val, "%d-%d-%d %d:%d:%d %c", &a.tm_year, &a.tm_mon, &a.tm_mday,
                   &a.tm_hour, &a.tm_min, &a.tm_sec, &extra) != 6) return "date is not YYYY-MM-DD HH:MM:SS";
        a.tm_year -= 1900; a.tm_mon--;
        b = a;
        timegm(&b); /* a date that normalises to another one was not a date */
        if (b.tm_mday != a.tm_mday || b.tm_mon != a.tm_mon || b.tm_hour != a.tm_hour ||
            b.tm_min != a.tm_min || b.tm_sec != a.tm_sec) return "no such date";
        b = a; b.tm_isdst = -1;
        mktime(&b);
        int tm[9] = {a.tm_sec, a.tm_min, a.tm_hour, a.tm_mday, a.tm_mon, a.tm_year, b.tm_wday, b.tm_yday, b.tm_isdst};
        memcpy(s->tm, tm, sizeof tm);
        s->has_date = 1;
        return NULL;
    }
    if (!strcmp(line, "laps")) {
        s->nlaps = 0;
        for (;;) {
            t = strtod(val, &end);
            if (end == val) break;
            s->laps = realloc(s->laps, (s->nlaps + 1) * sizeof(double));
            s->laps[s->nlaps++] = t;
            if (t > s->duration) s->duration = t;
            val = end;
        }
        return *val ? "laps are not numbers" : NULL;
    }
    if (!strcmp(line, "channel")) {
        char *units = strchr(val, '|'), *group = units ? strchr(units + 1, '|') : NULL;
        if (!group) return "channel is not name|units|group";
        *units++ = 0; *group++ = 0;
        int g = !strcmp(group, "gps");
        if (!g && strcmp(group, "main")) return "channel group is not main or gps";
        s->ch[g] = realloc(s->ch[g], (s->nch[g] + 1) * sizeof(chan));
        *cur = &s->ch[g][s->nch[g]++];
        **cur = (chan){strdup(val), strdup(units), 0, NULL, NULL};
        return NULL;
    }
    return "unknown key";
}

int open_file(const char *path) {
    FILE *fp = fopen(path, "r");
    if (!fp) { snprintf(err, sizeof err, "%s: %s", path, strerror(errno)); return -1; }
    session *s = calloc(1, sizeof *s);
    chan *cur = NULL;
    char *line = NULL;
    size_t cap = 0;
    ssize_t len;
    int no = 0, f = 0;
    const char *why = NULL;
    while (!why && (len = getline(&line, &cap, fp)) >= 0) {
        no++;
        while (len && (line[len - 1] == '\n' || line[len - 1] == '\r')) line[--len] = 0;
        if (no == 1) why = strcmp(line, "XRK STAND-IN") ? "not a stand-in session file" : NULL;
        else if (*line) why = parse_line(s, line, &cur);
    }
    if (!no) why = "not a stand-in session file";
    free(line); fclose(fp);
    if (!why) {
        for (f = 1; f < 64 && files[f]; f++) {}
        if (f == 64) why = "too many open files";
    }
    if (why) {
        snprintf(err, sizeof err, "%s, line %d: %s", path, no, why);
        release(s);
        return -1;
    }
    files[f] = s;
    return f;
}

static session *F(int f) { return f > 0 && f < 64 ? files[f] : NULL; }
static chan *C(int f, int g, int c) { session *s = F(f); return s && c >= 0 && c < s->nch[g] ? &s->ch[g][c] : NULL; }

int SetDllDirectory(const void *path) { (void)path; return 1; }
const char *get_library_date(void) { return __DATE__; }
const char *get_last_open_error(void) { return err; }
int set_GPS_sample_freq(double freq) { return freq > 0; }

int close_file_i(int f) {
    session *s = F(f);
    if (!s) return 0;
    release(s);
    files[f] = NULL;
    return 1;
}

static const char *text(int f, int k) { session *s = F(f); return s ? s->text[k] : NULL; }
const char *get_vehicle_name(int f) { return text(f, 0); }
const char *get_track_name(int f) { return text(f, 1); }
const char *get_racer_name(int f) { return text(f, 2); }
const char *get_championship_name(int f) { return text(f, 3); }
const char *get_session_type_name(int f) { return text(f, 4); }

const int *get_date_and_time(int f) { session *s = F(f); return s && s->has_date ? s->tm : NULL; }
int get_laps_count(int f) { session *s = F(f); return s ? s->nlaps : 0; }

int get_lap_info(int f, int l, double *start, double *duration) {
    session *s = F(f);
    if (!s || l < 0 || l >= s->nlaps) return 0;
    *start = s->laps[l];
    *duration = (l + 1 < s->nlaps ? s->laps[l + 1] : s->duration) - s->laps[l];
    return 1;
}

int get_session_duration(int f, double *duration) {
    session *s = F(f);
    if (!s) return 0;
    *duration = s->duration;
    return 1;
}

static int count(int f, int g) { session *s = F(f); return s ? s->nch[g] : 0; }
static const char *name(int f, int g, int c) { chan *h = C(f, g, c); return h ? h->name : NULL; }
static const char *units(int f, int g, int c) { chan *h = C(f, g, c); return h ? h->units : NULL; }
static int nsamples(int f, int g, int c) { chan *h = C(f, g, c); return h ? h->n : 0; }
static int samples(int f, int g, int c, double *t, double *v, int cnt) {
    chan *h = C(f, g, c);
    if (!h) return 0;
    int n = cnt < h->n ? cnt : h->n;
    memcpy(t, h->t, n * sizeof(double));
    memcpy(v, h->v, n * sizeof(double));
    return n;
}

int get_channels_count(int f) { return count(f, 0); }
const char *get_channel_name(int f, int c) { return name(f, 0, c); }
const char *get_channel_units(int f, int c) { return units(f, 0, c); }
int get_channel_samples_count(int f, int c) { return nsamples(f, 0, c); }
int get_channel_samples(int f, int c, double *t, double *v, int cnt) { return samples(f, 0, c, t, v, cnt); }
int get_GPS_channels_count(int f) { return count(f, 1); }
const char *get_GPS_channel_name(int f, int c) { return name(f, 1, c); }
const char *get_GPS_channel_units(int f, int c) { return units(f, 1, c); }
int get_GPS_channel_samples_count(int f, int c) { return nsamples(f, 1, c); }
int get_GPS_channel_samples(int f, int c, double *t, double *v, int cnt) { return samples(f, 1, c, t, v, cnt); }
