/* Stand-in for jtty_seldetec.dll, the JTTY text-mode engine behind FT8Win's JttyMotor.
 * A small text modem of its own: continuous-phase 2-FSK at 46.875 baud (256 samples a symbol
 * at 12000 Hz), tones at f - 23.4 Hz (bit 0) and f + 23.4 Hz (bit 1), so about 94 Hz wide.
 * A message: 16 alternating bits, a 16-bit sync word (the start mark), 10 bits a character
 * (start 0, 7-bit ASCII LSB first, even parity, stop 1), then EOT (0x04) as the end mark.
 * The receiver computes a DFT every 1/8 symbol on a 5.86 Hz grid around the RX frequency,
 * finds the start mark by correlation (timing and frequency, +-52 Hz) and reads the bits. */
#include <math.h>
#include <stdlib.h>
#include <string.h>

#define FS 12000.0
#define SPS 256                      /* samples a symbol */
#define HOP 32                       /* 8 hops a symbol */
#define HPS (SPS / HOP)
#define DF (FS / SPS / HPS)          /* grid step, 5.859375 Hz */
#define NB 27                        /* grid bins: -13..13 steps from the RX frequency */
#define NC 19                        /* centres: bins c (bit 0) and c + 8 (bit 1) */
#define NSYNC 32
#define RING 512
#define MAXLET 80
#define EOT 4
#define UMBRAL 0.7f
#define SYNC 0x41E6

typedef struct { long long id; float frec, inicio; int completo; char texto[MAXLET + 1]; } msj_t;

typedef struct {
    float frec_rx, cosv[NB][SPS], sinv[NB][SPS];
    float buf[SPS]; int n;
    long long h, min_j0, ids;
    float P[RING][NB], dn[RING][NC];
    int patron[NSYNC];
    /* search */
    int pendiente; float mejor; long long mejor_j0, hasta; int mejor_c;
    /* reception */
    int recibiendo, c, nbits, bits[10], malos; float calidad; long long prox;
    msj_t actual;
    msj_t *salida; int nsal, capsal;
} jtty_t;

static void tablas(jtty_t *j)
{
    for (int k = 0; k < NB; k++) {
        double f = j->frec_rx + (k - 13) * DF;
        for (int i = 0; i < SPS; i++) {
            j->cosv[k][i] = (float)cos(2 * M_PI * f * i / FS);
            j->sinv[k][i] = (float)sin(2 * M_PI * f * i / FS);
        }
    }
}

void jtty_reiniciar(jtty_t *j)
{
    j->n = 0; j->h = 0; j->min_j0 = 0;
    j->pendiente = 0; j->recibiendo = 0; j->nsal = 0;
}

jtty_t *jtty_crear(void)
{
    jtty_t *j = calloc(1, sizeof(jtty_t));
    if (!j) return NULL;
    for (int i = 0; i < NSYNC; i++)
        j->patron[i] = i < 16 ? (i % 2 ? -1 : 1) : ((SYNC >> (31 - i)) & 1 ? 1 : -1);
    j->frec_rx = 1500;
    tablas(j);
    jtty_reiniciar(j);
    return j;
}

void jtty_liberar(jtty_t *j)
{
    if (j) { free(j->salida); free(j); }
}

void jtty_frec_rx(jtty_t *j, float hz)
{
    if (hz == j->frec_rx) return;
    j->frec_rx = hz;
    tablas(j);
    /* What was heard on the old frequency is dropped. */
    j->recibiendo = 0; j->pendiente = 0; j->min_j0 = j->h;
}

/* The current message goes to the output (once per call, updated in place). */
static void anotar(jtty_t *j)
{
    for (int i = 0; i < j->nsal; i++)
        if (j->salida[i].id == j->actual.id) { j->salida[i] = j->actual; return; }
    if (j->nsal == j->capsal) {
        j->capsal = j->capsal ? 2 * j->capsal : 8;
        j->salida = realloc(j->salida, j->capsal * sizeof(msj_t));
    }
    j->salida[j->nsal++] = j->actual;
}

static void agregar(jtty_t *j, char ch)
{
    size_t l = strlen(j->actual.texto);
    if (l < MAXLET) { j->actual.texto[l] = ch; j->actual.texto[l + 1] = 0; }
}

static void caracter(jtty_t *j)
{
    int *b = j->bits, cod = 0, unos = 0;
    for (int i = 0; i < 7; i++) { cod |= b[1 + i] << i; unos += b[1 + i]; }
    int bueno = b[0] == 0 && b[9] == 1 && (unos + b[8]) % 2 == 0 && j->calidad / 10 >= 0.6f;
    if (bueno && cod == EOT) {
        j->actual.completo = 1; anotar(j);
        j->recibiendo = 0; j->min_j0 = j->h;
    } else if (bueno && cod >= 0x20 && cod <= 0x5F && strlen(j->actual.texto) < MAXLET) {
        for (; j->malos > 0; j->malos--) agregar(j, '?');
        agregar(j, (char)cod); anotar(j);
    } else if (++j->malos >= 2) {
        /* Two bad characters in a row: the signal is gone, the message stays incomplete. */
        j->recibiendo = 0; j->min_j0 = j->h;
    }
}

static void paso(jtty_t *j)
{
    long long h = j->h;
    float *P = j->P[h % RING], *dn = j->dn[h % RING];
    for (int k = 0; k < NB; k++) {
        float re = 0, im = 0;
        for (int i = 0; i < SPS; i++) { re += j->buf[i] * j->cosv[k][i]; im -= j->buf[i] * j->sinv[k][i]; }
        P[k] = re * re + im * im;
    }
    for (int c = 0; c < NC; c++) dn[c] = (P[c + 8] - P[c]) / (P[c + 8] + P[c] + 1e-12f);

    if (j->recibiendo) {
        if (h == j->prox) {
            int bit = dn[j->c] > 0;
            j->bits[j->nbits++] = bit;
            j->calidad += fabsf(dn[j->c]);
            j->prox += HPS;
            if (j->nbits == 10) { caracter(j); j->nbits = 0; j->calidad = 0; }
        }
        return;
    }
    long long j0 = h - (NSYNC - 1) * HPS;
    if (j0 >= j->min_j0) {
        for (int c = 0; c < NC; c++) {
            float s = 0;
            for (int i = 0; i < NSYNC; i++) s += j->patron[i] * j->dn[(j0 + i * HPS) % RING][c];
            s /= NSYNC;
            if (s > UMBRAL && (!j->pendiente || s > j->mejor)) {
                if (!j->pendiente) j->hasta = h + HPS;
                j->pendiente = 1; j->mejor = s; j->mejor_j0 = j0; j->mejor_c = c;
            }
        }
    }
    if (j->pendiente && h >= j->hasta) {
        /* Start mark found: a new message. */
        j->pendiente = 0; j->recibiendo = 1;
        j->c = j->mejor_c; j->nbits = 0; j->malos = 0; j->calidad = 0;
        j->prox = j->mejor_j0 + NSYNC * HPS;
        memset(&j->actual, 0, sizeof j->actual);
        j->actual.id = ++j->ids;
        j->actual.frec = j->frec_rx + (j->c - 9) * (float)DF;
        j->actual.inicio = (float)(j->mejor_j0 * HOP / FS);
    }
}

/* Decodes n samples; returns how many messages are new or grew (read them with jtty_mensaje). */
int jtty_recibir(jtty_t *j, const short *m, int n)
{
    j->nsal = 0;
    for (int i = 0; i < n; i++) {
        j->buf[j->n++] = m[i] / 32768.0f;
        if (j->n == SPS) {
            paso(j);
            j->h++;
            memmove(j->buf, j->buf + HOP, (SPS - HOP) * sizeof(float));
            j->n = SPS - HOP;
        }
    }
    return j->nsal;
}

int jtty_mensaje(jtty_t *j, int i, long long *id, float *frec, float *inicio, int *completo, char *texto, int cap)
{
    if (i < 0 || i >= j->nsal) return 0;
    msj_t *s = &j->salida[i];
    *id = s->id; *frec = s->frec; *inicio = s->inicio; *completo = s->completo;
    strncpy(texto, s->texto, cap - 1); texto[cap - 1] = 0;
    return 1;
}

/* Encodes texto at frec Hz. Writes the text as sent into mostrado and returns the number of
 * samples (0 if the text is empty or longer than 80 characters); the samples go to onda only
 * when cap is large enough. */
int jtty_transmitir(const char *texto, float frec, float *onda, int cap, char *mostrado, int capm)
{
    char t[256]; int l = 0;
    for (const unsigned char *p = (const unsigned char *)texto; *p && l < 255; p++) {
        int ch = (*p >= 'a' && *p <= 'z') ? *p - 32 : *p;
        if (ch >= 0x20 && ch <= 0x5F) t[l++] = (char)ch;
    }
    while (l > 0 && t[l - 1] == ' ') l--;
    t[l] = 0;
    int ini = 0;
    while (t[ini] == ' ') ini++;
    strncpy(mostrado, t + ini, capm - 1); mostrado[capm - 1] = 0;
    l -= ini;
    if (l <= 0 || l > MAXLET) return 0;

    int nbits = NSYNC + (l + 1) * 10 + 2, total = nbits * SPS;
    if (!onda || cap < total) return total;
    int bits[NSYNC + (MAXLET + 1) * 10 + 2], k = 0;
    for (int i = 0; i < NSYNC; i++) bits[k++] = i < 16 ? !(i % 2) : (SYNC >> (31 - i)) & 1;
    for (int c = 0; c <= l; c++) {
        int cod = c < l ? t[ini + c] : EOT, unos = 0;
        bits[k++] = 0;
        for (int i = 0; i < 7; i++) { bits[k++] = (cod >> i) & 1; unos += (cod >> i) & 1; }
        bits[k++] = unos & 1;
        bits[k++] = 1;
    }
    bits[k++] = 1; bits[k++] = 1;
    double fase = 0; int rampa = 60;
    for (int i = 0; i < total; i++) {
        double f = frec + (bits[i / SPS] ? 23.4375 : -23.4375);
        double a = 0.9;
        if (i < rampa) a *= 0.5 - 0.5 * cos(M_PI * i / rampa);
        if (total - 1 - i < rampa) a *= 0.5 - 0.5 * cos(M_PI * (total - 1 - i) / rampa);
        onda[i] = (float)(a * sin(fase));
        fase += 2 * M_PI * f / FS;
        if (fase > 2 * M_PI) fase -= 2 * M_PI;
    }
    return total;
}
