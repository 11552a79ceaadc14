/* Stand-in for winmm.dll, the Windows sound card API (waveIn / waveOut), as NAudio 1.10 calls it under Mono
 * (WaveInEvent, WaveOut.GetCapabilities, WaveOutEvent). Mono loads it as libwinmm.so from LD_LIBRARY_PATH.
 * One input device: capture reads the 16-bit WAV named by SELDETEC_WAV_IN (12000 Hz mono), looping, paced in
 * real time and aligned to UTC: the sample captured at Unix time t is the file's sample (t * rate) mod length.
 * No file set: silence. One output device: playback is written, paced in real time, to the WAV named by
 * SELDETEC_WAV_OUT in the format played (each waveOutOpen starts the file anew). No file set: discarded.
 * The callback event is a Mono handle: it is set through the runtime's SetEvent_internal icall. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <math.h>

enum { MM_OK = 0, MM_BADDEVICEID = 2, MM_INVALHANDLE = 5, MM_NOMEM = 7, MM_INVALPARAM = 11,
       WAVERR_BADFORMAT = 32, WAVERR_STILLPLAYING = 33, WAVERR_UNPREPARED = 34 };
enum { WHDR_DONE = 1, WHDR_PREPARED = 2, WHDR_INQUEUE = 0x10 };
#define QMAX 64

typedef struct Hdr { char *data; uint32_t len, rec; uintptr_t user; uint32_t flags, loops; struct Hdr *next; uintptr_t res; } Hdr;
#pragma pack(push, 2)
typedef struct { uint16_t tag, ch; uint32_t rate, bps; uint16_t align, bits, cb; } Fmt;
#pragma pack(pop)

typedef struct Dev {
    int out, started, quit, busy, gen;
    Fmt fmt;
    void *event;
    pthread_mutex_t mu;
    pthread_cond_t cv;
    pthread_t th;
    Hdr *q[QMAX];
    int head, n;
    double anchor, next;   /* in: monotonic time of frame 0; out: end of the last buffer played */
    int64_t k0;            /* in: file frame at anchor (Unix time x rate) */
    uint64_t k;            /* in: frames captured since anchor */
    int16_t *src; int64_t srclen; uint32_t srcrate;
    FILE *f; uint32_t data;
} Dev;

static pthread_mutex_t reg_mu = PTHREAD_MUTEX_INITIALIZER;
static Dev *reg[16];

/* ---- Mono event signalling ---- */
static int (*set_icall)(void *);
static void *set_method;
static void *(*rt_invoke)(void *, void *, void **, void **);
static void (*tools_attach)(void);
static void (*info_detach)(void);

static void resolve_mono(void) /* called on a managed thread */
{
    if (set_method) return;
    void *(*corlib)(void) = dlsym(RTLD_DEFAULT, "mono_get_corlib");
    void *(*cls)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*meth)(void *, const char *, int) = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    void *(*icall)(void *) = dlsym(RTLD_DEFAULT, "mono_lookup_internal_call");
    rt_invoke = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    tools_attach = dlsym(RTLD_DEFAULT, "mono_threads_attach_tools_thread");
    info_detach = dlsym(RTLD_DEFAULT, "mono_thread_info_detach");
    if (!corlib || !cls || !meth || !icall || !rt_invoke) return;
    void *k = cls(corlib(), "System.Threading", "NativeEventCalls");
    void *m = k ? meth(k, "SetEvent_internal", 1) : NULL;
    if (!m) return;
    set_icall = (int (*)(void *))icall(m);
    set_method = m;
}

static void signal_from_thread(Dev *d) { if (d->event && set_icall) set_icall(d->event); }

static void signal_from_managed(Dev *d)
{
    if (!d->event || !set_method) return;
    void *h = d->event, *args[1] = { &h };
    rt_invoke(set_method, NULL, args, NULL);
}

/* ---- helpers ---- */
static double mono_now(void)
{
    struct timespec ts; clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

static void wait_until(Dev *d, double t) /* with d->mu held; returns early on a state change */
{
    struct timespec ts = { (time_t)t, (long)((t - floor(t)) * 1e9) };
    pthread_cond_timedwait(&d->cv, &d->mu, &ts);
}

static Dev *find(void *h)
{
    Dev *d = NULL;
    pthread_mutex_lock(&reg_mu);
    for (int i = 0; i < 16 && h; i++) if (reg[i] == h) d = h;
    pthread_mutex_unlock(&reg_mu);
    return d;
}

static void finish(Dev *d, Hdr *h, uint32_t rec) /* with d->mu held: hand a buffer back */
{
    h->rec = rec;
    h->flags = (h->flags & ~WHDR_INQUEUE) | WHDR_DONE;
    d->head = (d->head + 1) % QMAX;
    d->n--;
}

static void load_wav(Dev *d, const char *path)
{
    FILE *f = fopen(path, "rb");
    if (!f) { fprintf(stderr, "winmm: cannot open %s\n", path); return; }
    unsigned char c[8]; Fmt fm = { 0 }; int has = 0;
    if (fread(c, 1, 8, f) != 8 || memcmp(c, "RIFF", 4) || fread(c, 1, 4, f) != 4 || memcmp(c, "WAVE", 4)) goto bad;
    while (fread(c, 1, 8, f) == 8) {
        uint32_t sz = c[4] | c[5] << 8 | c[6] << 16 | (uint32_t)c[7] << 24;
        if (!memcmp(c, "fmt ", 4)) {
            if (fread(&fm, 1, 16, f) != 16) goto bad;
            fseek(f, sz - 16 + (sz & 1), SEEK_CUR); has = 1;
        } else if (!memcmp(c, "data", 4)) {
            if (!has || fm.bits != 16 || fm.ch < 1) goto bad;
            int64_t frames = sz / (2 * fm.ch);
            int16_t *buf = malloc(frames * 2 * fm.ch + 2);
            if (!buf) goto bad;
            frames = fread(buf, 2 * fm.ch, frames, f);
            for (int64_t i = 0; i < frames; i++) buf[i] = buf[i * fm.ch]; /* first channel */
            if (frames <= 0) { free(buf); goto bad; }
            d->src = buf; d->srclen = frames; d->srcrate = fm.rate;
            fclose(f); return;
        } else fseek(f, sz + (sz & 1), SEEK_CUR);
    }
bad:
    fprintf(stderr, "winmm: %s is not a 16-bit PCM WAV\n", path);
    fclose(f);
}

static void write_header(Dev *d)
{
    uint32_t fsz = d->fmt.tag == 1 ? 16 : 18;
    uint32_t riff = 4 + 8 + fsz + 8 + d->data;
    Fmt fm = d->fmt; fm.cb = 0;
    fseek(d->f, 0, SEEK_SET);
    fwrite("RIFF", 1, 4, d->f); fwrite(&riff, 4, 1, d->f); fwrite("WAVEfmt ", 1, 8, d->f);
    fwrite(&fsz, 4, 1, d->f); fwrite(&fm, 1, fsz, d->f);
    fwrite("data", 1, 4, d->f); fwrite(&d->data, 4, 1, d->f);
    fseek(d->f, 0, SEEK_END);
    fflush(d->f);
}

static void capture(Dev *d, Hdr *h, uint32_t frames) /* frames from d->k on */
{
    int16_t *o = (int16_t *)h->data;
    for (uint32_t i = 0; i < frames; i++) {
        int16_t s = 0;
        if (d->src) {
            int64_t j = d->k0 + (int64_t)((d->k + i) * (double)d->srcrate / d->fmt.rate);
            s = d->src[((j % d->srclen) + d->srclen) % d->srclen];
        }
        for (int c = 0; c < d->fmt.ch; c++) *o++ = s;
    }
}

/* ---- the device thread: paces buffers and hands them back ---- */
static void *run(void *p)
{
    Dev *d = p;
    if (tools_attach) tools_attach();
    pthread_mutex_lock(&d->mu);
    while (!d->quit) {
        if (!d->started || !d->n) { pthread_cond_wait(&d->cv, &d->mu); continue; }
        Hdr *h = d->q[d->head];
        int gen = d->gen;
        uint32_t frames = h->len / d->fmt.align;
        double now = mono_now(), end;
        if (d->out) {
            end = (now > d->next ? now : d->next) + (double)frames / d->fmt.rate;
        } else {
            if (now - (d->anchor + (double)d->k / d->fmt.rate) > (double)frames / d->fmt.rate)
                d->k = (uint64_t)((now - d->anchor) * d->fmt.rate); /* no buffer was queued: samples are lost */
            end = d->anchor + (double)(d->k + frames) / d->fmt.rate;
        }
        while (!d->quit && d->gen == gen && d->started && mono_now() < end) wait_until(d, end);
        if (d->quit || d->gen != gen || !d->started) continue;
        uint32_t bytes = frames * d->fmt.align;
        if (d->out) {
            if (d->f) {
                fwrite(h->data, 1, bytes, d->f);
                d->data += bytes;
                write_header(d);
            }
            d->next = end;
        } else {
            capture(d, h, frames);
            d->k += frames;
        }
        finish(d, h, d->out ? 0 : bytes);
        d->busy = 1;
        pthread_mutex_unlock(&d->mu);
        signal_from_thread(d);
        pthread_mutex_lock(&d->mu);
        d->busy = 0;
        pthread_cond_broadcast(&d->cv);
    }
    pthread_mutex_unlock(&d->mu);
    if (tools_attach && info_detach) info_detach();
    return NULL;
}

/* ---- open / close ---- */
static int dev_ok(intptr_t id, int out) { int32_t i = (int32_t)id; return i == 0 || (out && i == -1); }

static int open_dev(void **ph, intptr_t id, const Fmt *fmt, void *cb, uint32_t flags, int out)
{
    if (!ph || !fmt) return MM_INVALPARAM;
    if (!dev_ok(id, out)) return MM_BADDEVICEID;
    if (fmt->align == 0 || fmt->rate == 0 || (!out && (fmt->tag != 1 || fmt->bits != 16))) return WAVERR_BADFORMAT;
    if (flags & 1) return MM_OK; /* WAVE_FORMAT_QUERY */
    resolve_mono();
    Dev *d = calloc(1, sizeof *d);
    if (!d) return MM_NOMEM;
    d->out = out; d->fmt = *fmt;
    d->event = (flags & 0x70000) == 0x50000 ? cb : NULL;
    d->started = out; /* output plays as soon as buffers come */
    pthread_mutex_init(&d->mu, NULL);
    pthread_condattr_t ca; pthread_condattr_init(&ca); pthread_condattr_setclock(&ca, CLOCK_MONOTONIC);
    pthread_cond_init(&d->cv, &ca);
    const char *path = getenv(out ? "SELDETEC_WAV_OUT" : "SELDETEC_WAV_IN");
    if (path && *path) {
        if (!out) load_wav(d, path);
        else if ((d->f = fopen(path, "w+b"))) write_header(d);
        else fprintf(stderr, "winmm: cannot write %s\n", path);
    }
    pthread_mutex_lock(&reg_mu);
    int slot = -1;
    for (int i = 0; i < 16; i++) if (!reg[i]) { slot = i; break; }
    if (slot >= 0) reg[slot] = d;
    pthread_mutex_unlock(&reg_mu);
    if (slot < 0 || pthread_create(&d->th, NULL, run, d)) {
        if (slot >= 0) { pthread_mutex_lock(&reg_mu); reg[slot] = NULL; pthread_mutex_unlock(&reg_mu); }
        if (d->f) fclose(d->f);
        free(d->src); free(d);
        return MM_NOMEM;
    }
    *ph = d;
    return MM_OK;
}

static int reset(void *hd) /* hand back every queued buffer */
{
    Dev *d = find(hd);
    if (!d) return MM_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    int any = d->n > 0;
    while (d->n) finish(d, d->q[d->head], 0);
    d->gen++;
    if (!d->out) d->started = 0;
    d->next = 0;
    pthread_cond_broadcast(&d->cv);
    while (d->busy) pthread_cond_wait(&d->cv, &d->mu);
    pthread_mutex_unlock(&d->mu);
    if (any) signal_from_managed(d);
    return MM_OK;
}

static int close_dev(void *hd)
{
    Dev *d = find(hd);
    if (!d) return MM_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    int busy = d->n > 0;
    pthread_mutex_unlock(&d->mu);
    if (busy) return WAVERR_STILLPLAYING;
    pthread_mutex_lock(&reg_mu);
    for (int i = 0; i < 16; i++) if (reg[i] == d) reg[i] = NULL;
    pthread_mutex_unlock(&reg_mu);
    pthread_mutex_lock(&d->mu);
    d->quit = 1;
    pthread_cond_broadcast(&d->cv);
    pthread_mutex_unlock(&d->mu);
    pthread_join(d->th, NULL);
    if (d->f) { write_header(d); fclose(d->f); }
    free(d->src);
    pthread_mutex_destroy(&d->mu); pthread_cond_destroy(&d->cv);
    free(d);
    return MM_OK;
}

static int prepare(void *hd, Hdr *h, int on)
{
    if (!find(hd)) return MM_INVALHANDLE;
    if (!h || !h->data) return MM_INVALPARAM;
    if (!on && (h->flags & WHDR_INQUEUE)) return WAVERR_STILLPLAYING;
    h->flags = on ? (h->flags | WHDR_PREPARED) & ~WHDR_DONE : h->flags & ~WHDR_PREPARED;
    return MM_OK;
}

static int enqueue(void *hd, Hdr *h)
{
    Dev *d = find(hd);
    if (!d) return MM_INVALHANDLE;
    if (!h || !(h->flags & WHDR_PREPARED)) return WAVERR_UNPREPARED;
    if (h->flags & WHDR_INQUEUE) return WAVERR_STILLPLAYING;
    pthread_mutex_lock(&d->mu);
    if (d->n == QMAX) { pthread_mutex_unlock(&d->mu); return MM_NOMEM; }
    h->rec = 0;
    h->flags = (h->flags & ~WHDR_DONE) | WHDR_INQUEUE;
    d->q[(d->head + d->n++) % QMAX] = h;
    pthread_cond_broadcast(&d->cv);
    pthread_mutex_unlock(&d->mu);
    return MM_OK;
}

static int caps(intptr_t id, unsigned char *c, int size, int out)
{
    if (!dev_ok(id, out)) return MM_BADDEVICEID;
    if (!c || size < 40) return MM_INVALPARAM;
    memset(c, 0, size);
    c[0] = 1; c[2] = out ? 2 : 1;                         /* wMid, wPid */
    snprintf((char *)c + 8, 32, out ? "WAV file output" : "WAV file input");
    if (size >= 46) {
        uint32_t formats = 0xFFFFF; uint16_t ch = out ? 2 : 1;
        memcpy(c + 40, &formats, 4); memcpy(c + 44, &ch, 2);
    }
    if (out && size >= 52) { uint32_t support = 4; memcpy(c + 48, &support, 4); } /* WAVECAPS_VOLUME */
    return MM_OK;
}

/* ---- exports ---- */
int waveInGetNumDevs(void) { return 1; }
int waveOutGetNumDevs(void) { return 1; }
int waveInGetDevCaps(intptr_t id, void *c, int size) { return caps(id, c, size, 0); }
int waveOutGetDevCaps(intptr_t id, void *c, int size) { return caps(id, c, size, 1); }
int waveInOpen(void **ph, intptr_t id, const Fmt *f, void *cb, void *inst, uint32_t fl) { (void)inst; return open_dev(ph, id, f, cb, fl, 0); }
int waveOutOpen(void **ph, intptr_t id, const Fmt *f, void *cb, void *inst, uint32_t fl) { (void)inst; return open_dev(ph, id, f, cb, fl, 1); }
int waveInPrepareHeader(void *hd, Hdr *h, int size) { (void)size; return prepare(hd, h, 1); }
int waveOutPrepareHeader(void *hd, Hdr *h, int size) { (void)size; return prepare(hd, h, 1); }
int waveInUnprepareHeader(void *hd, Hdr *h, int size) { (void)size; return prepare(hd, h, 0); }
int waveOutUnprepareHeader(void *hd, Hdr *h, int size) { (void)size; return prepare(hd, h, 0); }
int waveInAddBuffer(void *hd, Hdr *h, int size) { (void)size; return enqueue(hd, h); }
int waveOutWrite(void *hd, Hdr *h, int size) { (void)size; return enqueue(hd, h); }
int waveInReset(void *hd) { return reset(hd); }
int waveOutReset(void *hd) { return reset(hd); }
int waveInClose(void *hd) { return close_dev(hd); }
int waveOutClose(void *hd) { return close_dev(hd); }

int waveInStart(void *hd)
{
    Dev *d = find(hd);
    if (!d) return MM_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    if (!d->started) {
        struct timespec rt; clock_gettime(CLOCK_REALTIME, &rt);
        d->anchor = mono_now();
        d->k0 = (int64_t)rt.tv_sec * d->srcrate + (int64_t)((double)rt.tv_nsec * d->srcrate / 1e9);
        d->k = 0;
        d->started = 1;
        pthread_cond_broadcast(&d->cv);
    }
    pthread_mutex_unlock(&d->mu);
    return MM_OK;
}

int waveInStop(void *hd) /* the buffer being filled comes back with what was captured so far */
{
    Dev *d = find(hd);
    if (!d) return MM_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    int any = 0;
    if (d->started && d->n) {
        Hdr *h = d->q[d->head];
        double got = (mono_now() - d->anchor) * d->fmt.rate - (double)d->k;
        uint32_t frames = h->len / d->fmt.align;
        if (got < 0) got = 0;
        if (got < frames) frames = (uint32_t)got;
        capture(d, h, frames);
        d->k += frames;
        finish(d, h, frames * d->fmt.align);
        any = 1;
    }
    d->started = 0;
    d->gen++;
    pthread_cond_broadcast(&d->cv);
    while (d->busy) pthread_cond_wait(&d->cv, &d->mu);
    pthread_mutex_unlock(&d->mu);
    if (any) signal_from_managed(d);
    return MM_OK;
}
