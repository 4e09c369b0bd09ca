/*
 * Stand-in for the card reader: winscard.dll (PC/SC) and the memory-card library (MCard API), for
 * the functions that QuaroTia calls, with Windows' layouts (32-bit DWORD, ANSI names).
 *
 * Readers and cards are files in one folder, named by QUAROTIA_CARDS (default: the current folder):
 *   NAME.reader  a reader called NAME is attached while this file exists;
 *   NAME.card    a card is in reader NAME while this file exists.
 * A card file is text: TYPE=3 (1024 bytes, 2-byte PIN) or TYPE=6 (256 bytes, 3-byte PIN), PIN=<hex>,
 * MEMORY=<hex>. What the program writes goes to the card file at once.
 *
 * Built with -DMKCARD it is the tool that makes a card file:  mkcard FILE TYPE [PINHEX]
 * (a blank card, every byte FF, with the factory PIN FF FF / FF FF FF unless one is given).
 */
#include <dirent.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef uint32_t DWORD;
typedef int32_t LONG;
typedef intptr_t HANDLE_T;

#define SCARD_E_CANCELLED 0x80100002u
#define SCARD_E_INVALID_HANDLE 0x80100003u
#define SCARD_E_INSUFFICIENT_BUFFER 0x80100008u
#define SCARD_E_UNKNOWN_READER 0x80100009u
#define SCARD_E_TIMEOUT 0x8010000Au
#define SCARD_E_NO_SMARTCARD 0x8010000Cu
#define SCARD_E_NO_READERS_AVAILABLE 0x8010002Eu
#define MCARD_E_NOT_INITIALIZED 0xA0100803u
#define MCARD_E_BUFFER_TOO_SMALL 0xA0100811u
#define MCARD_E_INVALID_PARAMETER 0xA0100812u
#define MCARD_E_INVALID_MEMORY_RANGE 0xA0100824u
#define MCARD_W_PIN_VERIFY_NEEDED 0xA0100876u
#define MCARD_W_PIN_VERIFY_FAILED 0xA0100877u

#define STATE_CHANGED 0x2u
#define STATE_UNKNOWN 0x4u
#define STATE_EMPTY 0x10u
#define STATE_PRESENT 0x20u

typedef struct {
    char *szReader;
    void *pvUserData;
    DWORD dwCurrentState;
    DWORD dwEventState;
    DWORD cbAtr;
    unsigned char rgbAtr[36];
} READERSTATE;

typedef struct {
    int type, pinlen, size;
    unsigned char pin[3];
    unsigned char mem[1024];
} CARD;

#define MAXH 256
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int cancelled[MAXH];   /* PC/SC contexts: 1..MAXH-1 */
static int nextctx = 1;
static char *mcontexts[MAXH]; /* MCard contexts: the reader's name */
static struct { char *reader; int verified; CARD card; } *mcards[MAXH];

static const char *folder(void) {
    const char *f = getenv("QUAROTIA_CARDS");
    return f && *f ? f : ".";
}

static void path_of(char *out, size_t n, const char *reader, const char *ext) {
    snprintf(out, n, "%s/%s%s", folder(), reader, ext);
}

static int exists(const char *reader, const char *ext) {
    char p[4096];
    struct stat st;
    path_of(p, sizeof p, reader, ext);
    return stat(p, &st) == 0;
}

static int hexval(char c) {
    return c >= '0' && c <= '9' ? c - '0' : (c | 32) >= 'a' && (c | 32) <= 'f' ? (c | 32) - 'a' + 10 : -1;
}

static int unhex(const char *s, unsigned char *out, int max) {
    int n = 0;
    while (n < max && hexval(s[0]) >= 0 && hexval(s[1]) >= 0) {
        out[n++] = (unsigned char)(hexval(s[0]) * 16 + hexval(s[1]));
        s += 2;
    }
    return n;
}

static void set_type(CARD *c, int type) {
    c->type = type;
    c->size = type == 3 ? 1024 : 256;
    c->pinlen = type == 3 ? 2 : 3;
}

static int load_card(const char *file, CARD *c) {
    FILE *f = fopen(file, "r");
    static char line[8192];
    if (!f) return 0;
    memset(c, 0xFF, sizeof *c);
    set_type(c, 6);
    while (fgets(line, sizeof line, f)) {
        if (!strncmp(line, "TYPE=", 5)) set_type(c, atoi(line + 5));
        else if (!strncmp(line, "PIN=", 4)) unhex(line + 4, c->pin, 3);
        else if (!strncmp(line, "MEMORY=", 7)) unhex(line + 7, c->mem, 1024);
    }
    fclose(f);
    return 1;
}

static int save_card(const char *file, const CARD *c) {
    FILE *f = fopen(file, "w");
    int i;
    if (!f) return 0;
    fprintf(f, "TYPE=%d\nPIN=", c->type);
    for (i = 0; i < c->pinlen; i++) fprintf(f, "%02X", c->pin[i]);
    fprintf(f, "\nMEMORY=");
    for (i = 0; i < c->size; i++) fprintf(f, "%02X", c->mem[i]);
    fprintf(f, "\n");
    return fclose(f) == 0;
}

#ifdef MKCARD
int main(int argc, char **argv) {
    CARD c;
    if (argc < 3 || (atoi(argv[2]) != 3 && atoi(argv[2]) != 6)) {
        fprintf(stderr, "usage: mkcard FILE TYPE(3|6) [PINHEX]\n");
        return 2;
    }
    memset(&c, 0xFF, sizeof c);
    set_type(&c, atoi(argv[2]));
    if (argc > 3 && unhex(argv[3], c.pin, 3) != c.pinlen) {
        fprintf(stderr, "the PIN of a type %d card has %d bytes\n", c.type, c.pinlen);
        return 2;
    }
    return save_card(argv[1], &c) ? 0 : 1;
}
#else

/* The attached readers, as a list of NUL-terminated names ending with one more NUL. */
static int list_readers(char *buf, int max, int *count) {
    DIR *d = opendir(folder());
    struct dirent *e;
    int n = 0;
    *count = 0;
    if (!d) return 0;
    while ((e = readdir(d))) {
        size_t l = strlen(e->d_name);
        if (l > 7 && !strcmp(e->d_name + l - 7, ".reader") && n + (int)l < max - 1) {
            memcpy(buf + n, e->d_name, l - 7);
            buf[n + l - 7] = 0;
            n += (int)l - 6;
            (*count)++;
        }
    }
    closedir(d);
    buf[n++] = 0;
    return n;
}

static int valid_ctx(HANDLE_T h) { return h > 0 && h < nextctx; }

LONG SCardEstablishContext(DWORD scope, void *r1, void *r2, HANDLE_T *ctx) {
    pthread_mutex_lock(&lock);
    *ctx = nextctx < MAXH ? nextctx++ : MAXH - 1;
    cancelled[*ctx] = 0;
    pthread_mutex_unlock(&lock);
    return 0;
}

LONG SCardReleaseContext(HANDLE_T ctx) { return valid_ctx(ctx) ? 0 : (LONG)SCARD_E_INVALID_HANDLE; }

LONG SCardCancel(HANDLE_T ctx) {
    if (!valid_ctx(ctx)) return (LONG)SCARD_E_INVALID_HANDLE;
    cancelled[ctx] = 1;
    return 0;
}

LONG SCardListReaders(HANDLE_T ctx, const char *groups, char *readers, DWORD *len) {
    char buf[8192];
    int count, n = list_readers(buf, sizeof buf, &count);
    if (!count) return (LONG)SCARD_E_NO_READERS_AVAILABLE;
    if (readers) {
        if (*len < (DWORD)n) return (LONG)SCARD_E_INSUFFICIENT_BUFFER;
        memcpy(readers, buf, n);
    }
    *len = n;
    return 0;
}

/* The state that the reader (or, for \\?PNP?\Notification, the set of readers) is in now. */
static DWORD state_of(READERSTATE *rs) {
    if (!strcmp(rs->szReader, "\\\\?PNP?\\Notification")) {
        char buf[8192];
        int count;
        list_readers(buf, sizeof buf, &count);
        return (DWORD)count << 16;
    }
    rs->cbAtr = 0;
    if (!exists(rs->szReader, ".reader")) return STATE_UNKNOWN;
    if (!exists(rs->szReader, ".card")) return STATE_EMPTY;
    {
        static const unsigned char atr[] = {0xA2, 0x13, 0x10, 0x91};
        memcpy(rs->rgbAtr, atr, sizeof atr);
        rs->cbAtr = sizeof atr;
    }
    return STATE_PRESENT;
}

LONG SCardGetStatusChange(HANDLE_T ctx, DWORD timeout, READERSTATE *states, DWORD count) {
    struct timespec start, now;
    DWORD i;
    if (!valid_ctx(ctx)) return (LONG)SCARD_E_INVALID_HANDLE;
    clock_gettime(CLOCK_MONOTONIC, &start);
    for (;;) {
        int changed = 0;
        for (i = 0; i < count; i++) {
            DWORD s = state_of(&states[i]);
            if (s != (states[i].dwCurrentState & ~STATE_CHANGED)) {
                states[i].dwEventState = s | STATE_CHANGED;
                changed = 1;
            } else {
                states[i].dwEventState = s;
            }
        }
        if (changed) return 0;
        if (cancelled[ctx]) {
            cancelled[ctx] = 0;
            return (LONG)SCARD_E_CANCELLED;
        }
        clock_gettime(CLOCK_MONOTONIC, &now);
        if (timeout != 0xFFFFFFFFu &&
            (now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000 >= timeout)
            return (LONG)SCARD_E_TIMEOUT;
        usleep(50000);
    }
}

LONG SCardConnect(HANDLE_T ctx, const char *reader, DWORD share, DWORD protocols, HANDLE_T *card, DWORD *active) {
    if (!valid_ctx(ctx)) return (LONG)SCARD_E_INVALID_HANDLE;
    if (!exists(reader, ".reader")) return (LONG)SCARD_E_UNKNOWN_READER;
    if (!exists(reader, ".card")) return (LONG)SCARD_E_NO_SMARTCARD;
    *card = ctx;
    *active = 4;
    return 0;
}

LONG SCardDisconnect(HANDLE_T card, DWORD disposition) { return 0; }

/* ------------------------------------------------------------------ MCard */

static int free_slot(void **table) {
    int i;
    for (i = 1; i < MAXH; i++)
        if (!table[i]) return i;
    return 0;
}

LONG MCardInitialize(HANDLE_T sctx, const char *reader, HANDLE_T *mctx, DWORD *version) {
    int i;
    if (!valid_ctx(sctx)) return (LONG)SCARD_E_INVALID_HANDLE;
    if (!reader || !exists(reader, ".reader")) return (LONG)SCARD_E_UNKNOWN_READER;
    pthread_mutex_lock(&lock);
    i = free_slot((void **)mcontexts);
    if (i) mcontexts[i] = strdup(reader);
    pthread_mutex_unlock(&lock);
    if (!i) return (LONG)MCARD_E_NOT_INITIALIZED;
    *mctx = i;
    if (version) *version = 0x00010000;
    return 0;
}

LONG MCardShutdown(HANDLE_T mctx) {
    if (mctx <= 0 || mctx >= MAXH || !mcontexts[mctx]) return (LONG)MCARD_E_NOT_INITIALIZED;
    pthread_mutex_lock(&lock);
    free(mcontexts[mctx]);
    mcontexts[mctx] = NULL;
    pthread_mutex_unlock(&lock);
    return 0;
}

LONG MCardConnect(HANDLE_T mctx, DWORD mode, unsigned char cardtype, HANDLE_T *hcard) {
    char p[4096];
    int i;
    if (mctx <= 0 || mctx >= MAXH || !mcontexts[mctx]) return (LONG)MCARD_E_NOT_INITIALIZED;
    path_of(p, sizeof p, mcontexts[mctx], ".card");
    pthread_mutex_lock(&lock);
    i = free_slot((void **)mcards);
    if (i) {
        mcards[i] = calloc(1, sizeof *mcards[i]);
        if (!load_card(p, &mcards[i]->card)) {
            free(mcards[i]);
            mcards[i] = NULL;
            pthread_mutex_unlock(&lock);
            return (LONG)SCARD_E_NO_SMARTCARD;
        }
        mcards[i]->reader = strdup(mcontexts[mctx]);
    }
    pthread_mutex_unlock(&lock);
    if (!i) return (LONG)MCARD_E_NOT_INITIALIZED;
    *hcard = i;
    return 0;
}

#define CARD_OF(h) ((h) > 0 && (h) < MAXH ? mcards[h] : NULL)

LONG MCardDisconnect(HANDLE_T hcard, DWORD disposition) {
    if (!CARD_OF(hcard)) return (LONG)SCARD_E_INVALID_HANDLE;
    pthread_mutex_lock(&lock);
    free(mcards[hcard]->reader);
    free(mcards[hcard]);
    mcards[hcard] = NULL;
    pthread_mutex_unlock(&lock);
    return 0;
}

LONG MCardGetAttrib(HANDLE_T hcard, DWORD attr, unsigned char *buf, DWORD *len) {
    if (!CARD_OF(hcard)) return (LONG)SCARD_E_INVALID_HANDLE;
    if (attr != 0) return (LONG)MCARD_E_INVALID_PARAMETER;
    if (*len < 1) return (LONG)MCARD_E_BUFFER_TOO_SMALL;
    buf[0] = (unsigned char)mcards[hcard]->card.type;
    *len = 1;
    return 0;
}

LONG MCardReadMemory(HANDLE_T hcard, unsigned char zone, DWORD offset, unsigned char *buf, DWORD *len) {
    CARD *c;
    if (!CARD_OF(hcard)) return (LONG)SCARD_E_INVALID_HANDLE;
    c = &mcards[hcard]->card;
    if ((uint64_t)offset + *len > (uint64_t)c->size) return (LONG)MCARD_E_INVALID_MEMORY_RANGE;
    memcpy(buf, c->mem + offset, *len);
    return 0;
}

static LONG save(HANDLE_T hcard) {
    char p[4096];
    path_of(p, sizeof p, mcards[hcard]->reader, ".card");
    if (!exists(mcards[hcard]->reader, ".card")) return (LONG)SCARD_E_NO_SMARTCARD;
    return save_card(p, &mcards[hcard]->card) ? 0 : (LONG)SCARD_E_NO_SMARTCARD;
}

LONG MCardWriteMemory(HANDLE_T hcard, unsigned char zone, DWORD offset, const unsigned char *data, DWORD *len) {
    CARD *c;
    if (!CARD_OF(hcard)) return (LONG)SCARD_E_INVALID_HANDLE;
    c = &mcards[hcard]->card;
    if (!mcards[hcard]->verified) return (LONG)MCARD_W_PIN_VERIFY_NEEDED;
    if ((uint64_t)offset + *len > (uint64_t)c->size) return (LONG)MCARD_E_INVALID_MEMORY_RANGE;
    memcpy(c->mem + offset, data, *len);
    return save(hcard);
}

LONG MCardVerifyPIN(HANDLE_T hcard, unsigned char pinid, const unsigned char *pin, unsigned char len) {
    CARD *c;
    if (!CARD_OF(hcard)) return (LONG)SCARD_E_INVALID_HANDLE;
    c = &mcards[hcard]->card;
    mcards[hcard]->verified = len == c->pinlen && !memcmp(pin, c->pin, len);
    return mcards[hcard]->verified ? 0 : (LONG)MCARD_W_PIN_VERIFY_FAILED;
}

LONG MCardChangePIN(HANDLE_T hcard, unsigned char pinid, const unsigned char *oldpin, unsigned char oldlen,
                    const unsigned char *newpin, unsigned char newlen) {
    CARD *c;
    if (!CARD_OF(hcard)) return (LONG)SCARD_E_INVALID_HANDLE;
    c = &mcards[hcard]->card;
    if (oldlen != c->pinlen || memcmp(oldpin, c->pin, oldlen)) return (LONG)MCARD_W_PIN_VERIFY_FAILED;
    if (newlen != c->pinlen) return (LONG)MCARD_E_INVALID_PARAMETER;
    memcpy(c->pin, newpin, newlen);
    return save(hcard);
}
#endif
