/*
 * scapi.c - a STAND-IN for the card-reader vendor's native libraries scapi_ope.dll and scapi_adm.dll.
 * Those are Windows-only vendor libraries that can't be had here, so this one C file plays the reader,
 * the card in it, its PIN pad and its fingerprint scanner. build.sh builds it twice, as
 * lib/libscapi_ope.so and lib/libscapi_adm.so, which Mono loads for "scapi_ope.dll" / "scapi_adm.dll".
 *
 * Where it reads its card: the folder named by the environment variable SCAPI_CARD_DIR (read at every
 * call; unset = no readers at all). Nothing it answers is fixed in this code. The folder holds:
 *   card.conf          key=value lines ('#' starts a comment line; lists are separated by '|'):
 *     readers, card_reader, card_type, atr, chip_serial, chip, os, pre_perso, perso, laser_no,
 *     adm_version, acm_version, template_version, bio_version, admin_state, authorize (pin|fp),
 *     pin1, pin2, tries1, tries2, pinpad (what the holder types, one entry per prompt, the last repeats),
 *     fingers (enrolled: fp id 0, 1), fp_tries, finger (now on the scanner), finger_image, applets,
 *     private (blocks needing a holder verify with share data 0x8000), locked, key (for EnvelopeGMSx)
 *   <AID>.<block id>   a data block's bytes exactly as on the card, e.g. A000000054480001.0
 * Card text (blocks and card.conf values) is windows-874; text handed to the caller is UTF-8, text from
 * the caller is UTF-8 and stored as windows-874. Card state changes are written back to the folder at
 * once; the session (open reader, applet, verification, PIN-pad position, snapped finger) is per process.
 *
 * Strings from the caller arrive as writable UTF-8 buffers (Mono, VBByRefStr / ByVal String Declare). After
 * the call Mono turns back into the caller's string only the first L bytes, L being the string's length in
 * UTF-16 units, and throws when those bytes end inside a character. So an output buffer's capacity is L
 * (equal to strlen for the Space(n) buffers callers pre-fill; a NUL-filled buffer has none), nothing is written
 * past it, no NUL follows a text value, and a written buffer and every input string are left with whole
 * characters in their first L bytes (settle, take).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <dirent.h>
#include <openssl/evp.h>
#include <openssl/hmac.h>

enum { /* status codes, as in SCAPI_STATUS.vb */
    ST_INCORRECT_PIN = 0x3E9, ST_PIN_BLOCKED = 0x3EA, ST_NO_PERMIT_FROM_HOLDER = 0x3EB,
    ST_NOT_FP_AUTHORIZE = 0x3EC, ST_NOT_PIN_AUTHORIZE = 0x3ED, ST_PINBOX_OBJ_ERROR = 0x3EE,
    ST_NEW_PIN_NOT_MATCH = 0x3EF, ST_AUTHENTICATION_FAILED = 0x3F3, ST_NO_PERMISSION = 0x3FE,
    ST_CONDITION_NOT_SATISFIED = 0x400, ST_APPLICATION_NOT_EXIST = 0x44D, ST_INPUT_INCORRECT = 0x4B2,
    ST_WRONG_OPTION = 0x4B3, ST_REFERENCE_DATA_NOT_FOUND = 0x4BC, ST_UNKNOWN_READER = 0x7D1,
    ST_NO_CARD_PRESENT = 0x7D2, ST_READER_NOT_OPEN_YET = 0x7D3
};
#define LINE 1024
#define PUT(p, v) do { if (p) *(p) = (v); } while (0)

static struct {
    int open; char reader[LINE]; char aid[40];
    int verified, share;        /* holder verified this session; share data granted */
    int fp_opt, fp_share;       /* from SetRequiredFP; fp_opt -1 = none asked */
    char snapped[LINE];         /* finger taken by MOC_SnapImage */
    int pad_pos;                /* next PIN-pad entry; starts again when the pinpad line changes */
    char pad_list[LINE];
} S = { .fp_opt = -1 };

static void reset(void) { memset(&S, 0, sizeof S); S.fp_opt = -1; }
static short ok(int *st) { PUT(st, 0); return 0; }
static short fail(int *st, int code) { PUT(st, code); return -1; }

/* ---------- card folder files ---------- */
static char *path(char *p, const char *name) {
    const char *d = getenv("SCAPI_CARD_DIR");
    if (!d || !*d) p[0] = 0; else snprintf(p, 4096, "%s/%s", d, name);
    return p;
}
static unsigned char *slurp(const char *file, long *len) {
    FILE *f = fopen(file, "rb"); unsigned char *b = NULL; long n;
    if (!f) return NULL;
    if (fseek(f, 0, SEEK_END) == 0 && (n = ftell(f)) >= 0 && (b = malloc(n + 1))) {
        rewind(f);
        if (fread(b, 1, n, f) != (size_t)n) { free(b); b = NULL; } else { b[n] = 0; if (len) *len = n; }
    }
    fclose(f); return b;
}
static void rtrim(char *s) { size_t n = strlen(s); while (n && strchr(" \t\r\n", s[n - 1])) s[--n] = 0; }

/* value of key in card.conf into out[LINE] ("" when absent); returns 1 when the key is there */
static int conf(const char *key, char *out) {
    char p[4096], *txt = (char *)slurp(path(p, "card.conf"), NULL), *line, *save = NULL;
    size_t kl = strlen(key); int found = 0;
    out[0] = 0;
    if (!txt) return 0;
    for (line = strtok_r(txt, "\n", &save); line && !found; line = strtok_r(NULL, "\n", &save)) {
        line += strspn(line, " \t");
        if (*line != '#' && !strncmp(line, key, kl) && line[kl] == '=') { snprintf(out, LINE, "%s", line + kl + 1); found = 1; }
    }
    free(txt); rtrim(out); return found;
}
static int conf_int(const char *key, int def) { char v[LINE]; return conf(key, v) && *v ? atoi(v) : def; }

/* sets key=val in card.conf, keeping the other lines */
static void conf_set(const char *key, const char *val) {
    char p[4096], tmp[4200], *txt, *line; size_t kl = strlen(key); long n = 0; int done = 0; FILE *f;
    if (!(txt = (char *)slurp(path(p, "card.conf"), &n))) return;
    snprintf(tmp, sizeof tmp, "%s.tmp", p);
    if (!(f = fopen(tmp, "wb"))) { free(txt); return; }
    for (line = txt; *line; ) {
        char *end = strchr(line, '\n'), *k = line + strspn(line, " \t");
        size_t len = end ? (size_t)(end - line + 1) : strlen(line);
        if (!done && *k != '#' && !strncmp(k, key, kl) && k[kl] == '=') { fprintf(f, "%s=%s\n", key, val); done = 1; }
        else fwrite(line, 1, len, f);
        line += len;
    }
    if (!done) fprintf(f, "%s%s=%s\n", n && txt[n - 1] != '\n' ? "\n" : "", key, val);
    if (fclose(f) == 0) rename(tmp, p); else remove(tmp);
    free(txt);
}
static void conf_set_int(const char *key, int v) { char s[16]; snprintf(s, sizeof s, "%d", v); conf_set(key, s); }

/* i-th item of a '|' list into out (may be NULL); returns the number of items */
static int item(const char *list, int i, char *out) {
    int n = 0; const char *s = list;
    if (out) out[0] = 0;
    if (!*list) return 0;
    for (;;) {
        const char *e = strchr(s, '|'); size_t l = e ? (size_t)(e - s) : strlen(s);
        if (n++ == i && out) { memcpy(out, s, l); out[l] = 0; }
        if (!e) return n;
        s = e + 1;
    }
}
static int has(const char *list, const char *x) {
    char it[LINE]; int i, n = item(list, 0, NULL);
    for (i = 0; i < n; i++) if (item(list, i, it), !strcmp(it, x)) return 1;
    return 0;
}

/* ---------- windows-874 <-> UTF-8 ---------- */
static const unsigned short extra874[][2] = { {0x80, 0x20AC}, {0x85, 0x2026}, {0x91, 0x2018}, {0x92, 0x2019},
    {0x93, 0x201C}, {0x94, 0x201D}, {0x95, 0x2022}, {0x96, 0x2013}, {0x97, 0x2014}, {0xA0, 0x00A0} };
#define NEXTRA (sizeof extra874 / sizeof extra874[0])

static unsigned dec874(unsigned char c) {
    size_t i;
    if (c < 0x80) return c;
    if (c >= 0xA1 && c <= 0xFB) return 0x0E01 + (c - 0xA1);
    for (i = 0; i < NEXTRA; i++) if (extra874[i][0] == c) return extra874[i][1];
    return 0xFFFD;
}
static unsigned char enc874(unsigned u) {
    size_t i;
    if (u < 0x80) return (unsigned char)u;
    if (u >= 0x0E01 && u <= 0x0E5B) return (unsigned char)(u - 0x0E01 + 0xA1);
    for (i = 0; i < NEXTRA; i++) if (extra874[i][1] == u) return (unsigned char)extra874[i][0];
    return '?';
}
/* windows-874 bytes src[0..n) as UTF-8 into buf of capacity cap, stopping before a character that
   doesn't fit whole; returns the bytes written */
static size_t put874(char *buf, size_t cap, const unsigned char *src, size_t n) {
    size_t i, o = 0;
    for (i = 0; i < n; i++) {
        unsigned u = dec874(src[i]); size_t l = u < 0x80 ? 1 : u < 0x800 ? 2 : 3;
        if (o + l > cap) break;
        if (l == 1) buf[o] = (char)u;
        else if (l == 2) { buf[o] = (char)(0xC0 | u >> 6); buf[o + 1] = (char)(0x80 | (u & 0x3F)); }
        else { buf[o] = (char)(0xE0 | u >> 12); buf[o + 1] = (char)(0x80 | (u >> 6 & 0x3F)); buf[o + 2] = (char)(0x80 | (u & 0x3F)); }
        o += l;
    }
    return o;
}
/* ---------- the caller's string buffers ---------- */
static size_t cap_of(const char *buf) {          /* L: the managed string's length in UTF-16 units */
    size_t L = 0; const unsigned char *p = (const unsigned char *)buf;
    for (; p && *p; p++) L += (*p & 0xC0) != 0x80 ? 1 + (*p >= 0xF0) : 0;
    return L;
}
/* blanks, from byte i to L, every byte that is not part of a whole UTF-8 character within the first L bytes */
static void settle(char *buf, size_t i, size_t L) {
    unsigned char *p = (unsigned char *)buf; size_t m, k;
    while (i < L) {
        m = p[i] < 0x80 ? 1 : p[i] >= 0xF0 ? 4 : p[i] >= 0xE0 ? 3 : p[i] >= 0xC0 ? 2 : 0;
        for (k = 1; m && k < m && i + k < L && (p[i + k] & 0xC0) == 0x80; k++) ;
        if (m && k == m) i += m; else p[i++] = ' ';
    }
}
/* an input string: its copy (to free), the buffer itself left safe for Mono to read back */
static char *take(char *s) {
    char *c = strdup(s ? s : "");
    if (s) settle(s, 0, cap_of(s));
    return c;
}
/* windows-874 bytes into an output buffer as UTF-8 */
static void put_bytes(char *buf, const unsigned char *src, size_t n) {
    size_t L = cap_of(buf);
    if (buf) settle(buf, put874(buf, L, src, n), L);
}
static void put_text(char *buf, const char *s) { put_bytes(buf, (const unsigned char *)s, strlen(s)); }
static void put_conf(char *buf, const char *key) { char v[LINE]; conf(key, v); put_text(buf, v); }

/* UTF-8 s[0..n) to windows-874 bytes in out (room for n bytes); returns the length */
static size_t get874(const char *s, size_t n, unsigned char *out) {
    const unsigned char *p = (const unsigned char *)s, *e = p + n; size_t o = 0;
    while (p < e) {
        unsigned u = *p++; int stray = (u & 0xC0) == 0x80, more = u >= 0xF0 ? 3 : u >= 0xE0 ? 2 : u >= 0xC0 ? 1 : 0;
        if (more) u &= 0x3F >> more;
        for (; more && p < e && (*p & 0xC0) == 0x80; more--) u = u << 6 | (*p++ & 0x3F);
        out[o++] = more || stray ? '?' : enc874(u);
    }
    return o;
}
/* a text argument as windows-874 into out[LINE], trailing blanks dropped */
static char *arg(char *s, char *out) {
    char *c = take(s); size_t n = strlen(c);
    if (n >= LINE) n = LINE - 1;
    out[get874(c, n, (unsigned char *)out)] = 0; rtrim(out); free(c);
    return out;
}

/* ---------- reader, card, applet ---------- */
static short no_card(int *st) {
    char r[LINE];
    if (!S.open) return fail(st, ST_READER_NOT_OPEN_YET);
    if (!conf("card_reader", r) || !*r || strcmp(r, S.reader)) return fail(st, ST_NO_CARD_PRESENT);
    return 0;
}
#define NEED_CARD(st) do { if (no_card(st)) return -1; } while (0)

static int pin_authorize(void) { char v[LINE]; conf("authorize", v); return strcmp(v, "fp") != 0; }
static char *block_name(char *nm, int id) { snprintf(nm, 64, "%s.%d", S.aid, id); return nm; }

short SetDebugOption(int debug_level) { (void)debug_level; return 0; }

short ListReader(char *list, int *status) {
    char r[LINE], it[LINE], u[3 * LINE]; size_t cap = cap_of(list), o = 0, l; int i, n;
    conf("readers", r); n = item(r, 0, NULL);
    for (i = 0; i < n; i++) {
        item(r, i, it); l = put874(u, sizeof u, (unsigned char *)it, strlen(it));
        if (o + l + 2 > cap) break;          /* a name, its NUL and the closing NUL must fit */
        memcpy(list + o, u, l); list[o + l] = 0; o += l + 1;
    }
    if (o < cap) list[o++] = 0;
    if (list) settle(list, o, cap);
    return ok(status);
}

short OpenReader(char *reader_name, int *status) {
    char r[LINE], want[LINE];
    reset(); arg(reader_name, want); conf("readers", r);
    if (!*want || !has(r, want)) return fail(status, ST_UNKNOWN_READER);
    S.open = 1; strcpy(S.reader, want);
    return ok(status);
}

short CloseReader(void) { reset(); return 0; }

short GetCardStatus(char *atr, int *atrLen, int timeOut, int *cardType, int *status) {
    char a[LINE]; (void)timeOut;
    NEED_CARD(status);
    conf("atr", a); put_text(atr, a);
    PUT(atrLen, (int)strlen(a)); PUT(cardType, conf_int("card_type", 20));
    return ok(status);
}

short SelectApplet(unsigned char *aid, int aid_size, int *status) {
    char hex[40] = "", l[LINE], p[4096]; int i; DIR *d; struct dirent *e; int found;
    NEED_CARD(status);
    S.aid[0] = 0;
    if (!aid || aid_size <= 0 || aid_size > 16) return fail(status, ST_INPUT_INCORRECT);
    for (i = 0; i < aid_size; i++) sprintf(hex + 2 * i, "%02X", aid[i]);
    conf("applets", l); found = has(l, hex);
    if (!found && (d = opendir(path(p, ".")))) {
        while (!found && (e = readdir(d))) found = !strncmp(e->d_name, hex, 2 * aid_size) && e->d_name[2 * aid_size] == '.';
        closedir(d);
    }
    if (!found) return fail(status, ST_APPLICATION_NOT_EXIST);
    strcpy(S.aid, hex);
    return ok(status);
}

short GetCardInfo(char *card_sn, char *chip, char *os, char *pre_perso, char *perso, int *status) {
    NEED_CARD(status);
    put_conf(card_sn, "chip_serial"); put_conf(chip, "chip"); put_conf(os, "os");
    put_conf(pre_perso, "pre_perso"); put_conf(perso, "perso");
    return ok(status);
}

short GetInfoADM(char *version, int *state, int *authorize, char *laser_number, int *err_status) {
    NEED_CARD(err_status);
    put_conf(version, "adm_version"); put_conf(laser_number, "laser_no");
    PUT(state, conf_int("admin_state", 0)); PUT(authorize, pin_authorize());   /* AUTHORIZE_FP 0, AUTHORIZE_PIN 1 */
    return ok(err_status);
}

short GetInfoACM(char *version, int *auth_status, int *status) {
    NEED_CARD(status);
    put_conf(version, "acm_version"); PUT(auth_status, S.verified);
    return ok(status);
}

short GetInfoTemplate(char *version, int *state, char *share_data, int *err_status) {
    char h[16];
    NEED_CARD(err_status);
    put_conf(version, "template_version"); PUT(state, conf_int("admin_state", 0));
    snprintf(h, sizeof h, "%04X", S.share); put_text(share_data, h);
    return ok(err_status);
}

short GetStatusBio(char *version, char *bio_version, int *state, int *fp1_tryremain, int *fp2_tryremain, int *status) {
    char t[LINE], v[LINE];
    NEED_CARD(status);
    put_conf(version, "bio_version"); put_conf(bio_version, "bio_version");
    PUT(state, conf_int("admin_state", 0)); conf("fp_tries", t);
    PUT(fp1_tryremain, (item(t, 0, v), atoi(v))); PUT(fp2_tryremain, (item(t, 1, v), atoi(v)));
    return ok(status);
}

short GetMatchStatus(int req_type, int req_mode, char *in_buf, int in_size, char *out_buf, int *out_size, int *match_stt, int *status) {
    char *in = take(in_buf); size_t n = strlen(in), cap = cap_of(out_buf);
    (void)req_type; (void)req_mode;
    if (no_card(status)) { free(in); return -1; }
    if (in_size >= 0 && (size_t)in_size < n) n = (size_t)in_size;
    if (n > cap) for (n = cap; n && ((unsigned char)in[n] & 0xC0) == 0x80; n--) ;   /* whole characters only */
    if (n) memcpy(out_buf, in, n);
    if (out_buf) settle(out_buf, n, cap);
    free(in);
    PUT(out_size, (int)n); PUT(match_stt, S.verified ? 2 : 0);               /* MATCH_STATUS_MATCHED : NOT_MATCH */
    return ok(status);
}

/* ---------- data blocks ---------- */
static short read_block(int block_id, int offset, int data_size, char *data_buf, int *status) {
    char nm[64], p[4096], priv[LINE]; unsigned char *b; long n = 0;
    NEED_CARD(status);
    if (!*S.aid || !(b = slurp(path(p, block_name(nm, block_id)), &n))) return fail(status, ST_REFERENCE_DATA_NOT_FOUND);
    if (offset < 0 || data_size < 0 || (long)offset + data_size > n) { free(b); return fail(status, ST_INPUT_INCORRECT); }
    conf("private", priv);
    if (has(priv, nm) && !(S.verified && (S.share & 0x8000))) { free(b); return fail(status, ST_NO_PERMIT_FROM_HOLDER); }
    put_bytes(data_buf, b + offset, (size_t)data_size);
    free(b); return ok(status);
}
short ReadData(int block_id, int offset, int data_size, char *data_buf, int *status) { return read_block(block_id, offset, data_size, data_buf, status); }
short ReadDataRaw(int block_id, int offset, int data_size, char *data_buf, int *status) { return read_block(block_id, offset, data_size, data_buf, status); }

static short write_block(int block_id, int offset, int data_size, const char *d, size_t n, int *status) {
    char nm[64], p[4096], l[LINE]; long size; FILE *f; int r;
    NEED_CARD(status);
    if (!*S.aid || !(f = fopen(path(p, block_name(nm, block_id)), "r+b"))) return fail(status, ST_REFERENCE_DATA_NOT_FOUND);
    conf("locked", l);
    if (has(l, nm)) { fclose(f); return fail(status, ST_NO_PERMISSION); }
    fseek(f, 0, SEEK_END); size = ftell(f);
    if (offset < 0 || data_size < 0 || (long)offset + data_size > size) { fclose(f); return fail(status, ST_INPUT_INCORRECT); }
    if (n > (size_t)data_size) n = (size_t)data_size;
    r = fseek(f, offset, SEEK_SET) == 0 && fwrite(d, 1, n, f) == n;
    return fclose(f) == 0 && r ? ok(status) : fail(status, ST_INPUT_INCORRECT);
}
short WriteData(int block_id, int offset, int data_size, char *data_buf, int *status) {
    char *in = take(data_buf); size_t n = get874(in, strlen(in), (unsigned char *)in);   /* never longer than the UTF-8 */
    short r = write_block(block_id, offset, data_size, in, n, status);
    free(in); return r;
}

short LockData(int block_id, int *status) {
    char nm[64], p[4096], l[LINE], v[LINE + 80]; FILE *f;
    NEED_CARD(status);
    if (!*S.aid || !(f = fopen(path(p, block_name(nm, block_id)), "rb"))) return fail(status, ST_REFERENCE_DATA_NOT_FOUND);
    fclose(f); conf("locked", l);
    if (!has(l, nm)) { snprintf(v, sizeof v, "%s%s%s", l, *l ? "|" : "", nm); conf_set("locked", v); }
    return ok(status);
}

short SetStatusADM(int state, int *status) { NEED_CARD(status); conf_set_int("admin_state", state); return ok(status); }

/* ---------- PINs ---------- */
static int pad(char *out) {            /* next PIN-pad entry; 0 when there is no PIN pad */
    char l[LINE]; int n;
    conf("pinpad", l); n = item(l, 0, NULL);
    if (!n) return 0;
    if (strcmp(l, S.pad_list)) { strcpy(S.pad_list, l); S.pad_pos = 0; }
    item(l, S.pad_pos < n ? S.pad_pos : n - 1, out); S.pad_pos++;
    return 1;
}
static int tries(int id) { return conf_int(id ? "tries2" : "tries1", 0); }

/* PIN id known, allowed by authorize, not blocked: 0 when ready */
static short pin_ready(int id, int *try_remain, int *st) {
    if (id != 0 && id != 1) return fail(st, ST_REFERENCE_DATA_NOT_FOUND);
    if (id == 1 && !pin_authorize()) return fail(st, ST_NOT_PIN_AUTHORIZE);
    if (tries(id) <= 0) { PUT(try_remain, 0); return fail(st, ST_PIN_BLOCKED); }
    return 0;
}
/* compares pin with PIN id, counting down tries on a wrong one and resetting them on a right one */
static short pin_check(int id, const char *pin, int *try_remain, int *st) {
    char v[LINE]; int t = tries(id);
    conf(id ? "pin2" : "pin1", v);
    if (strcmp(v, pin)) {
        conf_set_int(id ? "tries2" : "tries1", --t); PUT(try_remain, t);
        return fail(st, t > 0 ? ST_INCORRECT_PIN : ST_PIN_BLOCKED);
    }
    conf_set_int(id ? "tries2" : "tries1", 3); PUT(try_remain, 3);
    return 0;
}
static short verify(int id, const char *pin, int share, int *try_remain, int *st) {
    if (pin_check(id, pin, try_remain, st)) return -1;
    S.verified = 1; S.share |= share;
    return ok(st);
}
static short change(int id, const char *cur, const char *n1, const char *n2, int *try_remain, int *st) {
    if (pin_check(id, cur, try_remain, st)) return -1;
    if (strcmp(n1, n2)) return fail(st, ST_NEW_PIN_NOT_MATCH);
    if (!*n1) return fail(st, ST_INPUT_INCORRECT);
    conf_set(id ? "pin2" : "pin1", n1);
    return ok(st);
}
static short overwrite1(const char *n1, const char *n2, int *st) {
    if (strcmp(n1, n2)) return fail(st, ST_NEW_PIN_NOT_MATCH);
    if (!*n1) return fail(st, ST_INPUT_INCORRECT);
    conf_set("pin1", n1); conf_set_int("tries1", 3);
    return ok(st);
}

short VerifyPIN(int pin_id, int share_data, int *try_remain, int *status) {
    char pin[LINE];
    NEED_CARD(status);
    if (pin_ready(pin_id, try_remain, status)) return -1;
    if (!pad(pin)) return fail(status, ST_PINBOX_OBJ_ERROR);
    return verify(pin_id, pin, share_data, try_remain, status);
}
short VerifyPIN_OBJ(int pin_id, char *pin_oid, int share_data, int *try_remain, int *status) {
    char pin[LINE];
    arg(pin_oid, pin);
    NEED_CARD(status);
    if (pin_ready(pin_id, try_remain, status)) return -1;
    return verify(pin_id, pin, share_data, try_remain, status);
}
short ChangePIN(int pin_id, int *try_remain, int *status) {
    char c[LINE], n1[LINE], n2[LINE];
    NEED_CARD(status);
    if (pin_ready(pin_id, try_remain, status)) return -1;
    if (!pad(c) || !pad(n1) || !pad(n2)) return fail(status, ST_PINBOX_OBJ_ERROR);
    return change(pin_id, c, n1, n2, try_remain, status);
}
short ChangePIN_OBJ(int pin_id, char *cpin_oid, char *npin1_oid, char *npin2_oid, int *try_remain, int *status) {
    char c[LINE], n1[LINE], n2[LINE];
    arg(cpin_oid, c); arg(npin1_oid, n1); arg(npin2_oid, n2);
    NEED_CARD(status);
    if (pin_ready(pin_id, try_remain, status)) return -1;
    return change(pin_id, c, n1, n2, try_remain, status);
}
short OverwritePIN1(int *status) {
    char n1[LINE], n2[LINE];
    NEED_CARD(status);
    if (!pad(n1) || !pad(n2)) return fail(status, ST_PINBOX_OBJ_ERROR);
    return overwrite1(n1, n2, status);
}
short OverwritePIN1_OBJ(char *pin_oid, int *status) {
    char n[LINE];
    arg(pin_oid, n);
    NEED_CARD(status);
    return overwrite1(n, n, status);
}
short SwitchAuthorize(int *status) {
    NEED_CARD(status);
    conf_set("authorize", pin_authorize() ? "fp" : "pin");
    return ok(status);
}

/* ---------- fingerprint scanner (match on card) ---------- */
short SetRequiredFP(int fp_opt, int share_data, int *status) {
    NEED_CARD(status);
    if (pin_authorize()) return fail(status, ST_NOT_FP_AUTHORIZE);
    if (fp_opt < 0 || fp_opt > 2) return fail(status, ST_WRONG_OPTION);
    S.fp_opt = fp_opt; S.fp_share = share_data;
    return ok(status);
}

short MOC_Init(int *status) { return ok(status); }

/* the image of the finger now on the scanner (NULL when there is none; *err set when its file is missing) */
static unsigned char *finger_image(long *n, int *err) {
    char f[LINE], img[LINE], p[4096]; unsigned char *b;
    *err = 0;
    if (!conf("finger", f) || !*f) return NULL;
    conf("finger_image", img);
    if (!*img || !(b = slurp(path(p, img), n))) { *err = 1; return NULL; }
    return b;
}

short MOC_ShowImageFile(char *fp_file, int *f_present, int *f_direction, int *status) {
    char *p = take(fp_file); long n = 0; int err, r = 0; unsigned char *b = finger_image(&n, &err); FILE *f = NULL;
    PUT(f_present, b ? 1 : 0); PUT(f_direction, 0);
    rtrim(p);
    if (b && *p && (f = fopen(p, "wb"))) r = fwrite(b, 1, n, f) == (size_t)n;
    if (f && fclose(f) != 0) r = 0;
    free(b); free(p);
    return err ? fail(status, ST_REFERENCE_DATA_NOT_FOUND) : !b || r ? ok(status) : fail(status, ST_INPUT_INCORRECT);
}

short MOC_SnapImage(int fp_id, int *status) {
    char f[LINE]; (void)fp_id;
    if (!conf("finger", f) || !*f) return fail(status, ST_CONDITION_NOT_SATISFIED);
    strcpy(S.snapped, f);
    return ok(status);
}

short MOC_VerifyFP(int fp_id, int *verify_status, int *status) {
    char l[LINE], enrolled[LINE];
    PUT(verify_status, -1);
    NEED_CARD(status);
    if (pin_authorize()) return fail(status, ST_NOT_FP_AUTHORIZE);
    if (!*S.snapped) return fail(status, ST_CONDITION_NOT_SATISFIED);
    conf("fingers", l);
    if (fp_id < 0 || fp_id >= item(l, 0, NULL) || (item(l, fp_id, enrolled), !*enrolled)) return fail(status, ST_REFERENCE_DATA_NOT_FOUND);
    if (S.fp_opt >= 0 && S.fp_opt != 2 && S.fp_opt != fp_id) return fail(status, ST_WRONG_OPTION);
    if (strcmp(S.snapped, enrolled)) return fail(status, ST_AUTHENTICATION_FAILED);
    PUT(verify_status, 1); S.verified = 1; S.share |= S.fp_share;
    return ok(status);
}

/* ---------- secure messaging ---------- */
short EnvelopeGMSx(int key_id, char *cryptogram, int cryptogram_len, char *request, int *request_len, int *status) {
    char key[LINE], hex[65], *c = take(cryptogram); unsigned char md[EVP_MAX_MD_SIZE]; unsigned mdl = 0, i;
    size_t n = strlen(c), cap = cap_of(request); short r;
    (void)key_id;
    if (cryptogram_len >= 0 && (size_t)cryptogram_len < n) n = (size_t)cryptogram_len;
    if (no_card(status)) r = -1;
    else if (!conf("key", key) || !*key) r = fail(status, ST_REFERENCE_DATA_NOT_FOUND);
    else if (cap < 64 || !HMAC(EVP_sha256(), key, (int)strlen(key), (unsigned char *)c, n, md, &mdl) || mdl != 32) r = fail(status, ST_INPUT_INCORRECT);
    else {
        for (i = 0; i < mdl; i++) sprintf(hex + 2 * i, "%02x", md[i]);
        memcpy(request, hex, 64); PUT(request_len, 64);
        r = ok(status);
    }
    if (request) settle(request, 0, cap);
    free(c); return r;
}
