/* Stand-in for the FT8 DLL ft8_seldetec.dll (FT8Native.vb), built as libft8_seldetec.so.
 * Decoding hands the audio to Debian's jt9 (package wsjtx); encoding takes the channel
 * tones from ft8code / ft4code and synthesises the continuous-phase FSK waveform. */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <math.h>
#include <pthread.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

typedef struct {              /* FT8Native.FT8Result, sequential layout */
    float snr, time_sec, freq_hz;
    char text[48];
    int score;                /* Score \ 1000: 0 normal decode, 10 + n AP decode of type n */
} FT8Result;

static pthread_mutex_t candado = PTHREAD_MUTEX_INITIALIZER;
static char ap_mi[16], ap_dx[16];
static float ap_frec = 1500;
static char carpeta[32];

static __attribute__((destructor)) void borrar_carpeta(void)
{
    DIR *d = carpeta[0] ? opendir(carpeta) : NULL;
    if (!d) return;
    struct dirent *e;
    while ((e = readdir(d)))
        if (e->d_name[0] != '.') unlinkat(dirfd(d), e->d_name, 0);
    closedir(d);
    rmdir(carpeta);
}

/* Runs argv (in dir when given), stdout into out; returns the bytes read or -1. */
static int ejecutar(char *const argv[], const char *dir, char *out, int cap)
{
    int p[2];
    if (pipe(p) != 0) return -1;
    posix_spawn_file_actions_t fa;
    posix_spawn_file_actions_init(&fa);
    if (dir) posix_spawn_file_actions_addchdir_np(&fa, dir);
    posix_spawn_file_actions_adddup2(&fa, p[1], 1);
    posix_spawn_file_actions_addclose(&fa, p[0]);
    posix_spawn_file_actions_addopen(&fa, 2, "/dev/null", 1, 0);
    pid_t pid;
    int rc = posix_spawnp(&pid, argv[0], &fa, NULL, argv, environ);
    posix_spawn_file_actions_destroy(&fa);
    close(p[1]);
    if (rc != 0) { close(p[0]); return -1; }
    int n = 0, r;
    /* Mono's GC signals may interrupt the reads */
    while ((r = read(p[0], out + n, cap - 1 - n)) > 0 || (r < 0 && errno == EINTR)) if (r > 0) n += r;
    char resto[512];
    while ((r = read(p[0], resto, sizeof resto)) > 0 || (r < 0 && errno == EINTR)) {}   /* drain what does not fit */
    close(p[0]);
    out[n] = 0;
    int st;
    while (waitpid(pid, &st, 0) < 0 && errno == EINTR) {}   /* the runtime may reap it first: the output is what counts */
    return n;
}

static void put16(FILE *f, int v) { fputc(v & 255, f); fputc((v >> 8) & 255, f); }
static void put32(FILE *f, int v) { put16(f, v & 0xffff); put16(f, (v >> 16) & 0xffff); }

int FT8_DecodeEx(const float *audio, int n, int sampleRate, int ft4, FT8Result *res, int max)
{
    if (!audio || n <= 0 || sampleRate <= 0 || max <= 0) return 0;
    int total = ft4 ? 90000 : 180000;             /* one period at 12000 Hz */
    char ruta[64], salida[65536], frec[16];
    pthread_mutex_lock(&candado);
    /* One folder per process: jt9 keeps its FFTW wisdom there, which makes later decodes faster. */
    if (!carpeta[0]) {
        snprintf(carpeta, sizeof carpeta, "/tmp/ft8_seldetec.XXXXXX");
        if (!mkdtemp(carpeta)) carpeta[0] = 0;
    }
    if (!carpeta[0]) { pthread_mutex_unlock(&candado); return 0; }
    snprintf(ruta, sizeof ruta, "%s/000000_000000.wav", carpeta);
    FILE *f = fopen(ruta, "wb");
    if (!f) { pthread_mutex_unlock(&candado); return 0; }
    fwrite("RIFF", 1, 4, f); put32(f, 36 + 2 * total); fwrite("WAVEfmt ", 1, 8, f);
    put32(f, 16); put16(f, 1); put16(f, 1); put32(f, 12000); put32(f, 24000); put16(f, 2); put16(f, 16);
    fwrite("data", 1, 4, f); put32(f, 2 * total);
    for (int i = 0; i < total; i++) {
        double t = (double)i * sampleRate / 12000.0, v = 0;   /* linear resampling */
        int k = (int)t;
        if (k + 1 < n) v = audio[k] + (audio[k + 1] - audio[k]) * (t - k);
        else if (k < n) v = audio[k];
        v *= 32767.0;
        put16(f, (int16_t)(v > 32767 ? 32767 : v < -32768 ? -32768 : v));
    }
    fclose(f);

    snprintf(frec, sizeof frec, "%d", (int)lrintf(ap_frec));
    char *argv[16]; int a = 0;
    argv[a++] = "jt9"; argv[a++] = ft4 ? "-5" : "-8"; argv[a++] = "-d"; argv[a++] = "2";
    argv[a++] = "-f"; argv[a++] = frec;
    if (ap_mi[0]) { argv[a++] = "-c"; argv[a++] = ap_mi; }
    if (ap_dx[0]) { argv[a++] = "-x"; argv[a++] = ap_dx; }
    argv[a++] = "000000_000000.wav"; argv[a] = NULL;
    int cuenta = 0;
    if (ejecutar(argv, carpeta, salida, sizeof salida) > 0) {
        /* 000000 -10  0.0 1500 ~  CQ K1ABC FN42                          a1 */
        char *resto;
        for (char *lin = strtok_r(salida, "\n", &resto); lin && cuenta < max; lin = strtok_r(NULL, "\n", &resto)) {
            int hora, snr, fr, pos = 0; float dt; char modo;
            if (sscanf(lin, "%d %d %f %d %c%n", &hora, &snr, &dt, &fr, &modo, &pos) != 5 || pos == 0) continue;
            char *m = lin + pos;
            while (*m == ' ') m++;
            int largo = (int)strnlen(m, 37);
            char *nota = m + largo;
            while (largo > 0 && m[largo - 1] == ' ') largo--;
            if (largo == 0) continue;
            FT8Result *r = &res[cuenta++];
            memset(r, 0, sizeof *r);
            r->snr = (float)snr;
            r->time_sec = dt + 0.5f;               /* jt9's DT counts from 0.5 s into the period */
            r->freq_hz = (float)fr;
            memcpy(r->text, m, largo < 47 ? largo : 47);
            char *ap = strchr(nota, 'a');
            if (ap && ap[1] >= '1' && ap[1] <= '9') r->score = (10 + ap[1] - '0') * 1000;
        }
    }
    pthread_mutex_unlock(&candado);
    return cuenta;
}

/* Returns the samples written, -1 for a message ft8code/ft4code reject, -2 when the buffer is
 * too small, -3 when the coder cannot be run. */
int FT8_EncodeEx(const char *texto, float frecHz, int sampleRate, int modo, float *bufer, int max)
{
    int ft4 = modo == 1, nsim = ft4 ? 105 : 79;
    const char *p = texto;
    while (p && *p == ' ') p++;
    if (!p || !*p || sampleRate <= 0) return -1;
    char salida[16384], msg[64];
    snprintf(msg, sizeof msg, "%s", texto);
    char *argv[] = { ft4 ? "ft4code" : "ft8code", msg, NULL };
    if (ejecutar(argv, NULL, salida, sizeof salida) <= 0) return -3;
    /* " 1. <message 37> <decoded 37> *": the asterisk marks a message that does not survive */
    char *lin = strstr(salida, " 1. ");
    if (!lin) return -1;
    char *fin = strchr(lin, '\n');
    if (!fin || fin - lin < 82 || memchr(lin + 78, '*', 4)) return -1;
    char *c = strstr(fin, "Channel symbols");
    if (!c || !(c = strchr(c, '\n')) || !(c = strchr(c + 1, '\n'))) return -3;
    int tonos[105], k = 0;
    for (c++; *c && *c != '\n' && k < nsim; c++)
        if (*c >= '0' && *c <= '7') tonos[k++] = *c - '0';
    if (k != nsim) return -3;

    double simbolo = ft4 ? 0.048 : 0.16, paso = 1.0 / simbolo;
    int nss = (int)lrint(sampleRate * simbolo), total = nss * nsim;
    if (total > max) return -2;
    int rampa = nss / 8;
    double fase = 0;
    for (int s = 0, i = 0; s < nsim; s++) {
        double dfase = 2 * M_PI * (frecHz + tonos[s] * paso) / sampleRate;
        for (int j = 0; j < nss; j++, i++) {
            double amp = 1.0;
            if (i < rampa) amp = 0.5 - 0.5 * cos(M_PI * i / rampa);
            else if (i >= total - rampa) amp = 0.5 - 0.5 * cos(M_PI * (total - 1 - i) / rampa);
            bufer[i] = (float)(amp * sin(fase));
            fase = fmod(fase + dfase, 2 * M_PI);
        }
    }
    return total;
}

void FT8_SetAP(const char *miCall, const char *dxCall, float frecRx)
{
    pthread_mutex_lock(&candado);
    snprintf(ap_mi, sizeof ap_mi, "%s", miCall ? miCall : "");
    snprintf(ap_dx, sizeof ap_dx, "%s", dxCall ? dxCall : "");
    ap_frec = frecRx;
    pthread_mutex_unlock(&candado);
}
