/* Stand-in for ITRWDRIVER.DLL, the driver of the NFC reader/writer that TOKINLib (003_SynoLin) calls.
 * The reader counts as attached while the environment variable ITRW_CARD_FILE is set, and a card lies
 * on it while the file that the variable names exists. The file is read at every call:
 *   line 1: <kind> <ID in hex> [<PMm in hex>]
 *           kind A = ISO 14443 type A (a type 2 tag, ID = UID), F = FeliCa (ID = IDm, then PMm),
 *           B = ISO 14443 type B (ID = PUPI)
 *   then, for kind A, the tag's memory: one 4-byte page per line in hex, from page 0.
 * READ (30 <page>) answers 16 bytes from that page on; WRITE (A2 <page> <4 bytes>) stores the page
 * and rewrites the file. Built by 003_SynoLin/SynoLin.csproj; SynoLin.dll.config maps ITRWDRIVER.DLL
 * here under Mono. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERR_NOT_OPEN 0xA101 /* the reader is not there; TOKINLib takes this as a disconnect */
#define ERR_CARD 1          /* no card, or the card refused the command */
#define MAX_PAGES 256

struct card {
    char kind, first[512];
    unsigned char id[16], pmm[8], mem[MAX_PAGES][4];
    int idlen, pages;
};

static int opened;

/* Reads one word of hex digits from *s (after any blanks) into out, at most max bytes. */
static int hexbytes(const char **s, unsigned char *out, int max)
{
    int n = 0;
    while (**s == ' ' || **s == '\t') (*s)++;
    for (; n < max && isxdigit((unsigned char)(*s)[0]) && isxdigit((unsigned char)(*s)[1]); *s += 2) {
        char byte[3] = { (*s)[0], (*s)[1], 0 };
        out[n++] = (unsigned char)strtol(byte, NULL, 16);
    }
    return n;
}

static int load(struct card *c)
{
    const char *path = getenv("ITRW_CARD_FILE");
    FILE *f = path ? fopen(path, "r") : NULL;
    char line[512];
    if (!f) return 0;
    memset(c, 0, sizeof *c);
    if (fgets(c->first, sizeof c->first, f)) {
        const char *s = c->first + 1;
        c->kind = toupper((unsigned char)c->first[0]);
        c->idlen = hexbytes(&s, c->id, sizeof c->id);
        hexbytes(&s, c->pmm, sizeof c->pmm);
        while (c->pages < MAX_PAGES && fgets(line, sizeof line, f)) {
            s = line;
            if (hexbytes(&s, c->mem[c->pages], 4) == 4) c->pages++;
        }
    }
    fclose(f);
    return c->idlen > 0;
}

static int save(const struct card *c)
{
    FILE *f = fopen(getenv("ITRW_CARD_FILE"), "w");
    if (!f) return 0;
    fputs(c->first, f);
    if (!strchr(c->first, '\n')) fputc('\n', f);
    for (int i = 0; i < c->pages; i++)
        fprintf(f, "%02X%02X%02X%02X\n", c->mem[i][0], c->mem[i][1], c->mem[i][2], c->mem[i][3]);
    return fclose(f) == 0;
}

int RW_Open(unsigned char port)
{
    if (!getenv("ITRW_CARD_FILE")) return ERR_NOT_OPEN;
    opened = 1;
    return 0;
}

int RW_Close(unsigned char port)
{
    if (!opened) return ERR_NOT_OPEN;
    opened = 0;
    return 0;
}

int RW_Reset(unsigned char port)
{
    return opened ? 0 : ERR_NOT_OPEN;
}

/* Target data as the reader gives it for one target, after its target number:
 * A: SENS_RES(2) SEL_RES(1) UID length(1) UID; F: POL_RES length(1) 01 IDm(8) PMm(8);
 * B: ATQB (50 PUPI(4) application data(4) protocol info(3)), ATTRIB_RES length(1), ATTRIB_RES. */
int RW_PassiveTarget(unsigned char port, unsigned char maxTg, unsigned char brTy, unsigned char initLen,
                     const unsigned char *init, unsigned char *nbTg, unsigned char *tg,
                     unsigned char *dataLen, unsigned char *data)
{
    struct card c;
    int n = 0;
    if (!opened || !getenv("ITRW_CARD_FILE")) return ERR_NOT_OPEN; /* unplugged since it was opened */
    *nbTg = 0;
    *dataLen = 0;
    if (maxTg == 0 || !load(&c)) return 0;
    if (c.kind == 'A' && brTy == 0) {
        data[n++] = 0x00;
        data[n++] = c.idlen == 4 ? 0x04 : c.idlen == 7 ? 0x44 : 0x84;
        data[n++] = 0x00;
        data[n++] = c.idlen;
        memcpy(data + n, c.id, c.idlen);
        n += c.idlen;
    } else if (c.kind == 'F' && (brTy == 1 || brTy == 2)) {
        data[n++] = 18;
        data[n++] = 0x01;
        memcpy(data + n, c.id, 8);
        memcpy(data + n + 8, c.pmm, 8);
        n += 16;
    } else if (c.kind == 'B' && brTy == 3) {
        memset(data, 0, 14);
        data[0] = 0x50;
        memcpy(data + 1, c.id, 4);
        data[12] = 1;
        n = 14;
    } else {
        return 0;
    }
    *nbTg = 1;
    *tg = 1;
    *dataLen = n;
    return 0;
}

int RW_DataExchange(unsigned char port, unsigned char tg, int16_t sendLen, const unsigned char *send,
                    int16_t *recvLen, unsigned char *recv, unsigned char *status)
{
    struct card c;
    if (!opened) return ERR_NOT_OPEN;
    *recvLen = 0;
    *status = 0;
    if (tg != 1 || sendLen < 2 || !load(&c) || c.kind != 'A' || send[1] >= c.pages) return ERR_CARD;
    if (send[0] == 0x30) {
        for (int i = 0; i < 16; i++) recv[i] = c.mem[(send[1] + i / 4) % c.pages][i % 4];
        *recvLen = 16;
        return 0;
    }
    if (send[0] == 0xA2 && sendLen >= 6) {
        memcpy(c.mem[send[1]], send + 2, 4);
        return save(&c) ? 0 : ERR_CARD;
    }
    return ERR_CARD;
}
