/*
 * Stand-in for winscard.dll (and kernel32's FormatMessageA) so that FENLARIA runs under
 * Mono on a machine with no card reader. It is not a PC/SC driver and talks to no device.
 *
 * Readers are the subfolders of the folder named by PCSC_STUB_DIR. A file "card" in a reader's
 * folder is the card in it and its bytes are the card's memory: 1024 or 4096 bytes a Mifare
 * Classic 1K or 4K, 0 bytes a mute card, any other size a memory card addressed by byte. An
 * optional text file "ifd-version" gives the reader's version; below 0x07000000 the reader
 * speaks the older command set, otherwise PC/SC 2. Exports exactly the functions that
 * clsPCSC.vb declares and calls, with 32-bit handles and sizes as its Declares have them.
 * Build: gcc -shared -fPIC -o libwinscard.so winscard.c -lpthread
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

#define OK 0
#define E_CANCELLED 0x80100002
#define E_INVALID_HANDLE 0x80100003
#define E_INVALID_PARAMETER 0x80100004
#define E_INSUFFICIENT_BUFFER 0x80100008
#define E_UNKNOWN_READER 0x80100009
#define E_TIMEOUT 0x8010000A
#define E_NO_SMARTCARD 0x8010000C
#define E_INVALID_VALUE 0x80100011
#define E_UNSUPPORTED_FEATURE 0x80100022
#define E_NO_READERS_AVAILABLE 0x8010002E
#define W_UNRESPONSIVE_CARD 0x80100066
#define W_REMOVED_CARD 0x80100069

#define ST_CHANGED 0x2
#define ST_UNKNOWN 0x4
#define ST_EMPTY 0x10
#define ST_PRESENT 0x20
#define ST_INUSE 0x100
#define ST_MUTE 0x200
#define ST_UNPOWERED 0x400

#define MAX_HANDLES 256
#define MAX_READERS 64
#define NAME_LEN 256

/* The layout of clsPCSC.SCARD_READERSTATE as the Declare marshals it. */
typedef struct {
    char *szReader;
    int32_t pvUserData;
    int32_t dwCurrentState;
    int32_t dwEventState;
    int32_t cbAtr;
    unsigned char rgbAtr[36];
} READERSTATE;

typedef struct { int32_t handle; int cancelled; } Context;
typedef struct {
    int32_t handle, context, protocol, auth_sector, key_loaded, key_type;
    char reader[NAME_LEN];
    unsigned char key[6];
} Card;
typedef struct { uint32_t id; int32_t length; unsigned char value[NAME_LEN]; } Attribute;
typedef struct { char name[NAME_LEN]; int unpowered, nattributes; Attribute attributes[16]; } Reader;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Context contexts[MAX_HANDLES];
static Card cards[MAX_HANDLES];
static Reader readers[MAX_READERS];
static int nreaders;
static int32_t next_handle = 0x10000;
/* Contactless escape settings, kept for the process. */
static int field_on = 1, pupi = 0, kbps848 = 0, retries_disabled = 0;

static int compare_names(const void *a, const void *b) { return strcmp(a, b); }

/* The reader names, sorted; returns how many. */
static int list_readers(char names[][NAME_LEN]) {
    const char *dir = getenv("PCSC_STUB_DIR");
    DIR *d = dir ? opendir(dir) : NULL;
    struct dirent *e;
    struct stat st;
    char path[2 * NAME_LEN + 8];
    int n = 0;
    if (!d) return 0;
    while ((e = readdir(d)) && n < MAX_READERS) {
        snprintf(path, sizeof path, "%s/%s", dir, e->d_name);
        if (e->d_name[0] != '.' && stat(path, &st) == 0 && S_ISDIR(st.st_mode))
            snprintf(names[n++], NAME_LEN, "%s", e->d_name);
    }
    closedir(d);
    qsort(names, n, NAME_LEN, compare_names);
    return n;
}

/* The position of a reader in the list, or -1 when it is not attached. */
static int reader_index(const char *name) {
    char names[MAX_READERS][NAME_LEN];
    int i, n = list_readers(names);
    for (i = 0; name && i < n; i++)
        if (strcmp(names[i], name) == 0) return i;
    return -1;
}

static Reader *reader_record(const char *name) {
    int i;
    for (i = 0; i < nreaders; i++)
        if (strcmp(readers[i].name, name) == 0) return &readers[i];
    if (nreaders == MAX_READERS) nreaders = 0;
    memset(&readers[nreaders], 0, sizeof(Reader));
    snprintf(readers[nreaders].name, NAME_LEN, "%s", name);
    return &readers[nreaders++];
}

static void reader_file(const char *reader, const char *file, char *path, size_t size) {
    snprintf(path, size, "%s/%s/%s", getenv("PCSC_STUB_DIR"), reader, file);
}

/* The card's size in bytes, or -1 when there is no card. */
static long card_size(const char *reader) {
    char path[2 * NAME_LEN + 16];
    struct stat st;
    reader_file(reader, "card", path, sizeof path);
    return stat(path, &st) == 0 ? (long)st.st_size : -1;
}

static int card_io(const char *reader, long offset, unsigned char *buffer, int length, int write) {
    char path[2 * NAME_LEN + 16];
    FILE *f;
    int done;
    reader_file(reader, "card", path, sizeof path);
    if (!(f = fopen(path, write ? "r+b" : "rb"))) return 0;
    fseek(f, offset, SEEK_SET);
    done = write ? (int)fwrite(buffer, 1, length, f) : (int)fread(buffer, 1, length, f);
    fclose(f);
    return done == length;
}

static uint32_t reader_version(const char *reader) {
    char path[2 * NAME_LEN + 16], text[32] = "";
    FILE *f;
    reader_file(reader, "ifd-version", path, sizeof path);
    if (!(f = fopen(path, "r"))) return 0x07000000;
    if (!fgets(text, sizeof text, f)) text[0] = 0;
    fclose(f);
    return (uint32_t)strtoul(text, NULL, 0);
}

static int is_mifare(long size) { return size == 1024 || size == 4096; }

static int build_atr(const char *reader, long size, unsigned char *atr) {
    int n, i;
    memset(atr, 0, 36);
    atr[0] = 0x3B;
    if (!is_mifare(size)) {
        static const unsigned char memory[] = {0x3B, 0x04, 0xA2, 0x13, 0x10, 0x91};
        memcpy(atr, memory, sizeof memory);
        return sizeof memory;
    }
    if (reader_version(reader) >= 0x07000000) {
        /* PC/SC part 3 storage card: RID A0 00 00 03 06, standard 03, card name 00 01 or 00 02. */
        static const unsigned char part3[] = {0x3B, 0x8F, 0x80, 0x01, 0x80, 0x4F, 0x0C, 0xA0, 0x00,
                                              0x00, 0x03, 0x06, 0x03, 0x00, 0x01, 0, 0, 0, 0};
        memcpy(atr, part3, sizeof part3);
        atr[14] = size == 1024 ? 0x01 : 0x02;
        n = sizeof part3;
    } else {
        /* The older reader: SAK in byte 12 and, with PUPI bytes on, 'A', the UID length and the UID. */
        atr[1] = 0x8F;
        atr[2] = 0x80;
        atr[3] = 0x01;
        atr[12] = size == 1024 ? 0x08 : 0x18;
        n = 13;
        if (pupi) {
            atr[11] = 'A';
            atr[13] = 4;
            card_io(reader, 0, atr + 14, 4, 0);
            n = 21;
        }
    }
    for (i = 1; i < n; i++) atr[n] ^= atr[i];
    return n + 1;
}

static Context *find_context(int32_t handle) {
    int i;
    for (i = 0; handle && i < MAX_HANDLES; i++)
        if (contexts[i].handle == handle) return &contexts[i];
    return NULL;
}

static Card *find_card(int32_t handle) {
    int i;
    for (i = 0; handle && i < MAX_HANDLES; i++)
        if (cards[i].handle == handle) return &cards[i];
    return NULL;
}

static int in_use(const char *reader) {
    int i;
    for (i = 0; i < MAX_HANDLES; i++)
        if (cards[i].handle && strcmp(cards[i].reader, reader) == 0) return 1;
    return 0;
}

static int32_t reader_state(const char *reader, unsigned char *atr, int32_t *atr_length) {
    long size;
    int32_t state;
    *atr_length = 0;
    memset(atr, 0, 36);
    if (reader_index(reader) < 0) return ST_UNKNOWN;
    size = card_size(reader);
    if (size < 0) {
        reader_record(reader)->unpowered = 0;
        return ST_EMPTY;
    }
    state = ST_PRESENT;
    if (size == 0) state |= ST_MUTE;
    else *atr_length = build_atr(reader, size, atr);
    if (in_use(reader)) state |= ST_INUSE;
    if (reader_record(reader)->unpowered) state |= ST_UNPOWERED;
    return state;
}

static int32_t choose_protocol(int32_t wanted) {
    if ((wanted & 1) && !(wanted & 2)) return 1;
    if (wanted & 0x10000) return 0x10000;
    return 2;
}

/* A connected card that is still in its reader, or the error that says why not. */
static uint32_t connected(int32_t handle, Card **card) {
    *card = find_card(handle);
    if (!*card) return E_INVALID_HANDLE;
    return card_size((*card)->reader) > 0 ? OK : W_REMOVED_CARD;
}

static uint32_t finish(uint32_t result) {
    pthread_mutex_unlock(&lock);
    return result;
}

uint32_t SCardEstablishContext(int32_t scope, int32_t reserved1, int32_t reserved2, int32_t *context) {
    int i;
    if (scope < 0 || scope > 2) return E_INVALID_VALUE;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAX_HANDLES && contexts[i].handle; i++) {}
    if (i == MAX_HANDLES) return finish(E_INVALID_PARAMETER);
    contexts[i].handle = *context = next_handle++;
    contexts[i].cancelled = 0;
    return finish(OK);
}

uint32_t SCardReleaseContext(int32_t context) {
    Context *c;
    int i;
    pthread_mutex_lock(&lock);
    if (!(c = find_context(context))) return finish(E_INVALID_HANDLE);
    c->handle = 0;
    for (i = 0; i < MAX_HANDLES; i++)
        if (cards[i].context == context) cards[i].handle = cards[i].context = 0;
    return finish(OK);
}

/* A cancel stays pending until a wait on that context takes it, so it cannot fall between two
 * waits of the status thread. */
uint32_t SCardCancel(int32_t context) {
    Context *c;
    pthread_mutex_lock(&lock);
    if (!(c = find_context(context))) return finish(E_INVALID_HANDLE);
    c->cancelled = 1;
    return finish(OK);
}

uint32_t SCardListReadersA(int32_t context, const char *groups, char *list, int32_t *length) {
    char names[MAX_READERS][NAME_LEN];
    int i, n, total = 1;
    pthread_mutex_lock(&lock);
    if (!find_context(context)) return finish(E_INVALID_HANDLE);
    n = list_readers(names);
    if (n == 0) return finish(E_NO_READERS_AVAILABLE);
    for (i = 0; i < n; i++) total += strlen(names[i]) + 1;
    if (list && *length < total) {
        *length = total;
        return finish(E_INSUFFICIENT_BUFFER);
    }
    *length = total;
    for (i = 0; list && i < n; i++) {
        strcpy(list, names[i]);
        list += strlen(names[i]) + 1;
    }
    if (list) *list = 0;
    return finish(OK);
}

uint32_t SCardGetStatusChange(int32_t context, int32_t timeout, READERSTATE *states, int32_t count) {
    struct timespec start, now;
    int n = count > 0 ? count : 1;
    unsigned char atr[n][36];
    int32_t state[n], length[n];
    int i, changed;
    clock_gettime(CLOCK_MONOTONIC, &start);
    for (;;) {
        Context *c;
        pthread_mutex_lock(&lock);
        if (!(c = find_context(context))) return finish(E_INVALID_HANDLE);
        if (c->cancelled) {
            c->cancelled = 0;
            return finish(E_CANCELLED);
        }
        for (i = 0, changed = 0; i < count; i++) {
            state[i] = reader_state(states[i].szReader, atr[i], &length[i]);
            if (state[i] != (states[i].dwCurrentState & ~ST_CHANGED)) {
                state[i] |= ST_CHANGED;
                changed = 1;
            }
        }
        for (i = 0; changed && i < count; i++) {
            states[i].dwEventState = state[i];
            states[i].cbAtr = length[i];
            memcpy(states[i].rgbAtr, atr[i], sizeof atr[i]);
        }
        if (changed) return finish(OK);
        pthread_mutex_unlock(&lock);
        clock_gettime(CLOCK_MONOTONIC, &now);
        if (timeout >= 0 && (now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000 >= timeout)
            return E_TIMEOUT;
        usleep(10000);
    }
}

uint32_t SCardConnectA(int32_t context, const char *reader, int32_t share, int32_t protocol, int32_t *handle,
                       int32_t *active) {
    long size;
    int i;
    pthread_mutex_lock(&lock);
    if (!find_context(context)) return finish(E_INVALID_HANDLE);
    if (reader_index(reader) < 0) return finish(E_UNKNOWN_READER);
    size = card_size(reader);
    if (size < 0) return finish(E_NO_SMARTCARD);
    if (size == 0) return finish(W_UNRESPONSIVE_CARD);
    for (i = 0; i < MAX_HANDLES && cards[i].handle; i++) {}
    if (i == MAX_HANDLES) return finish(E_INVALID_PARAMETER);
    memset(&cards[i], 0, sizeof(Card));
    cards[i].handle = *handle = next_handle++;
    cards[i].context = context;
    cards[i].protocol = *active = choose_protocol(protocol);
    cards[i].auth_sector = -1;
    snprintf(cards[i].reader, NAME_LEN, "%s", reader);
    reader_record(reader)->unpowered = 0;
    return finish(OK);
}

uint32_t SCardReconnect(int32_t handle, int32_t share, int32_t protocol, int32_t initialization, int32_t *active) {
    Card *card;
    uint32_t result;
    pthread_mutex_lock(&lock);
    if ((result = connected(handle, &card)) != OK) return finish(result);
    card->protocol = *active = choose_protocol(protocol);
    card->auth_sector = -1;
    reader_record(card->reader)->unpowered = 0;
    return finish(OK);
}

uint32_t SCardDisconnect(int32_t handle, int32_t disposition) {
    Card *card;
    pthread_mutex_lock(&lock);
    if (!(card = find_card(handle))) return finish(E_INVALID_HANDLE);
    if (disposition == 2) reader_record(card->reader)->unpowered = 1;
    card->handle = card->context = 0;
    return finish(OK);
}

uint32_t SCardBeginTransaction(int32_t handle) {
    Card *card;
    pthread_mutex_lock(&lock);
    return finish(connected(handle, &card));
}

uint32_t SCardEndTransaction(int32_t handle, int32_t disposition) {
    pthread_mutex_lock(&lock);
    return finish(find_card(handle) ? OK : E_INVALID_HANDLE);
}

uint32_t SCardState(int32_t handle, int32_t *state, int32_t *protocol, unsigned char *atr, int32_t *atr_length) {
    Card *card;
    unsigned char value[36];
    int32_t n;
    uint32_t result;
    pthread_mutex_lock(&lock);
    if ((result = connected(handle, &card)) != OK) return finish(result);
    n = build_atr(card->reader, card_size(card->reader), value);
    if (*atr_length < n) {
        *atr_length = n;
        return finish(E_INSUFFICIENT_BUFFER);
    }
    memcpy(atr, value, n);
    *atr_length = n;
    *state = 6; /* SCARD_SPECIFIC: powered, with its protocol set */
    *protocol = card->protocol;
    return finish(OK);
}

static const uint32_t known_attributes[] = {0x90303, 0x10100, 0x10101, 0x10102, 0x10103,
                                            0x7FFF0001, 0x7FFF0003, 0x7FFF0004};

static int known_attribute(uint32_t id) {
    size_t i;
    for (i = 0; i < sizeof known_attributes / sizeof known_attributes[0]; i++)
        if (known_attributes[i] == id) return 1;
    return 0;
}

/* The attribute's value as the reader gives it, or -1 when it has none. */
static int attribute(Card *card, uint32_t id, unsigned char *value) {
    Reader *reader = reader_record(card->reader);
    int32_t number;
    int i;
    for (i = 0; i < reader->nattributes; i++)
        if (reader->attributes[i].id == id) {
            memcpy(value, reader->attributes[i].value, reader->attributes[i].length);
            return reader->attributes[i].length;
        }
    switch (id) {
    case 0x90303: return build_atr(card->reader, card_size(card->reader), value);
    case 0x10100: return sprintf((char *)value, "PCSC stand-in");
    case 0x10101: return sprintf((char *)value, "Folder reader");
    case 0x10103: return sprintf((char *)value, "SN-%s", card->reader);
    case 0x7FFF0003:
    case 0x7FFF0004: return sprintf((char *)value, "%s", card->reader);
    case 0x10102:
    case 0x7FFF0001:
        number = id == 0x10102 ? (int32_t)reader_version(card->reader) : reader_index(card->reader);
        for (i = 0; i < 4; i++) value[i] = (unsigned char)(number >> (8 * i));
        return 4;
    }
    return -1;
}

uint32_t SCardGetAttrib(int32_t handle, uint32_t id, unsigned char *buffer, int32_t *length) {
    Card *card;
    unsigned char value[2 * NAME_LEN];
    int n;
    uint32_t result;
    pthread_mutex_lock(&lock);
    if ((result = connected(handle, &card)) != OK) return finish(result);
    if ((n = attribute(card, id, value)) < 0) return finish(E_UNSUPPORTED_FEATURE);
    if (*length < n) {
        *length = n;
        return finish(E_INSUFFICIENT_BUFFER);
    }
    memcpy(buffer, value, n);
    *length = n;
    return finish(OK);
}

uint32_t SCardSetAttrib(int32_t handle, uint32_t id, const unsigned char *buffer, int32_t length) {
    Card *card;
    Reader *reader;
    Attribute *slot;
    int i;
    uint32_t result;
    pthread_mutex_lock(&lock);
    if ((result = connected(handle, &card)) != OK) return finish(result);
    if (!known_attribute(id)) return finish(E_UNSUPPORTED_FEATURE);
    if (length < 1 || length > NAME_LEN) return finish(E_INVALID_PARAMETER);
    reader = reader_record(card->reader);
    for (i = 0; i < reader->nattributes && reader->attributes[i].id != id; i++) {}
    if (i == 16) return finish(E_INSUFFICIENT_BUFFER);
    if (i == reader->nattributes) reader->nattributes++;
    slot = &reader->attributes[i];
    slot->id = id;
    slot->length = length;
    memcpy(slot->value, buffer, length);
    return finish(OK);
}

/* Runs a contactless escape command; returns 0 when the reader does not know it. */
static int escape(Card *card, const unsigned char *command, int length, unsigned char *reply, int *reply_length) {
    int set = length > 1 && command[1] != 0xFF;
    *reply_length = 1;
    switch (length > 0 ? command[0] : 0) {
    case 0x96: /* RF field: 0 off, 1 on, FF asks; the answer is 0 while it is on */
        if (set) field_on = command[1] != 0;
        reply[0] = field_on ? 0 : 1;
        return length > 1;
    case 0x9B: /* PUPI bytes in the ATR */
        if (set) pupi = command[1] != 0;
        reply[0] = (unsigned char)pupi;
        return length > 1;
    case 0x9D: /* 848 kbps */
        if (set) kbps848 = command[1] != 0;
        reply[0] = (unsigned char)kbps848;
        return length > 1;
    case 0xA7: /* contactless retries: 0 keeps them, 1 disables them */
        if (set) retries_disabled = command[1];
        reply[0] = (unsigned char)retries_disabled;
        return length > 1;
    case 0x9E: /* baud-rate register: 33 at 848 kbps, 00 at 106 kbps */
        reply[0] = kbps848 ? 0x33 : 0x00;
        return 1;
    case 0x93: /* ATS: a Mifare Classic has no ISO 14443-4 layer, so only the length byte TL */
        reply[0] = 1;
        return card_size(card->reader) > 0;
    }
    return 0;
}

static int status(unsigned char *reply, int n, int sw) {
    reply[n] = (unsigned char)(sw >> 8);
    reply[n + 1] = (unsigned char)sw;
    return n + 2;
}

static int sector_of(int block) { return block < 128 ? block / 4 : 32 + (block - 128) / 16; }
static int trailer_of(int sector) { return sector < 32 ? sector * 4 + 3 : 128 + (sector - 32) * 16 + 15; }

static int mifare(Card *card, long size, const unsigned char *apdu, int lc, const unsigned char *data,
                  unsigned char *reply) {
    unsigned char cla = apdu[0], ins = apdu[1], p1 = apdu[2], p2 = apdu[3], trailer[16], value[16];
    int nblocks = (int)(size / 16), block, amount, i;
    int32_t number;
    if ((cla == 0xFC && ins == 0x20) || (cla == 0xFF && ins == 0x82)) {
        if (lc != 6) return status(reply, 0, 0x6700);
        memcpy(card->key, data, 6);
        card->key_loaded = 1;
        card->key_type = cla == 0xFC ? p1 : p2; /* 60 key A, 61 key B, FF either */
        return status(reply, 0, 0x9000);
    }
    if (cla == 0xFF && ins == 0x88) block = p2;
    else if (cla == 0xFF && ins == 0x86) block = lc == 5 ? data[1] << 8 | data[2] : -1;
    else if (cla == 0xFF && ins == 0xCA) {
        if (p1 != 0) return status(reply, 0, 0x6A81);
        card_io(card->reader, 0, reply, 4, 0);
        return status(reply, 4, 0x9000);
    } else if (cla == 0xFC && (ins == 0xB0 || ins == 0xD0 || ins == 0xF0)) block = p1;
    else if (cla == 0xFF && (ins == 0xB0 || ins == 0xD6 || ins == 0xF0)) block = p2;
    else return status(reply, 0, cla == 0xFC || cla == 0xFF ? 0x6D00 : 0x6E00);
    if (block < 0 || block >= nblocks) return status(reply, 0, 0x6A82);
    if (ins == 0x88 || ins == 0x86) {
        card_io(card->reader, trailer_of(sector_of(block)) * 16L, trailer, 16, 0);
        int type = ins == 0x86 ? data[3] : card->key_type; /* FF 88 takes the type loaded with the key */
        card->auth_sector = card->key_loaded && ((type != 0x61 && memcmp(card->key, trailer, 6) == 0) ||
                                                 (type != 0x60 && memcmp(card->key, trailer + 10, 6) == 0))
                                ? sector_of(block) : -1;
        return status(reply, 0, card->auth_sector < 0 ? 0x6300 : 0x9000);
    }
    if (card->auth_sector != sector_of(block)) return status(reply, 0, 0x6982);
    if (ins == 0xB0) {
        card_io(card->reader, block * 16L, reply, 16, 0);
        return status(reply, 16, 0x9000);
    }
    if (block == 0) return status(reply, 0, 0x6986);
    if (ins == 0xF0) {
        /* Older set: P2 C0/C1 and one value byte; PC/SC 2 set: C0/C1, block, 4 bytes LE. */
        int decrement = cla == 0xFC ? p2 == 0xC1 : lc == 6 && data[0] == 0xC1;
        if (cla == 0xFC ? lc != 2 : lc != 6) return status(reply, 0, 0x6700);
        amount = cla == 0xFC ? data[0] : (int32_t)(data[2] | data[3] << 8 | data[4] << 16 | (uint32_t)data[5] << 24);
        card_io(card->reader, block * 16L, value, 16, 0);
        number = (int32_t)(value[0] | value[1] << 8 | value[2] << 16 | (uint32_t)value[3] << 24);
        number = decrement ? number - amount : number + amount;
        for (i = 0; i < 4; i++) value[i] = (unsigned char)(number >> (8 * i));
        card_io(card->reader, block * 16L, value, 4, 1);
        return status(reply, 0, 0x9000);
    }
    if (lc != 16) return status(reply, 0, 0x6700);
    card_io(card->reader, block * 16L, (unsigned char *)data, 16, 1);
    return status(reply, 0, 0x9000);
}

static int memory_card(Card *card, long size, const unsigned char *apdu, int lc, const unsigned char *data,
                       int le, unsigned char *reply) {
    unsigned char ins = apdu[1];
    long address = apdu[2] << 8 | apdu[3];
    int n;
    if (ins == 0x20 || ins == 0x82 || ins == 0x84 || ins == 0xD2 || ins == 0x01)
        return status(reply, 0, 0x9000); /* PIN, authentication and page-size commands */
    if (ins < 0xB0 || (ins > 0xB4 && ins < 0xD0) || ins > 0xD4) return status(reply, 0, 0x6D00);
    if (address >= size) return status(reply, 0, 0x6B00);
    if (ins >= 0xD0) {
        if (address + lc > size) return status(reply, 0, 0x6B00);
        card_io(card->reader, address, (unsigned char *)data, lc, 1);
        return status(reply, 0, 0x9000);
    }
    n = le > 0 ? le : 256;
    if (n > size - address) n = (int)(size - address);
    card_io(card->reader, address, reply, n, 0);
    return status(reply, n, 0x9000);
}

uint32_t SCardTransmit(int32_t handle, const void *send_pci, const unsigned char *apdu, int32_t length,
                       void *receive_pci, unsigned char *response, int32_t *response_length) {
    Card *card;
    unsigned char reply[300];
    int n, lc = 0, le = -1, escape_length;
    long size;
    uint32_t result;
    pthread_mutex_lock(&lock);
    if ((result = connected(handle, &card)) != OK) return finish(result);
    if (length < 4) return finish(E_INVALID_PARAMETER);
    if (length == 5) le = apdu[4];
    else if (length > 5) {
        lc = apdu[4];
        if (length == 6 + lc) le = apdu[length - 1];
        else if (length != 5 + lc) return finish(E_INVALID_PARAMETER);
    }
    size = card_size(card->reader);
    if ((apdu[0] == 0xFF || apdu[0] == 0xFD) && apdu[1] == 0xCC)
        n = escape(card, apdu + 5, lc, reply, &escape_length) ? status(reply, escape_length, 0x9000)
                                                               : status(reply, 0, 0x6A81);
    else if (is_mifare(size)) n = mifare(card, size, apdu, lc, apdu + 5, reply);
    else n = memory_card(card, size, apdu, lc, apdu + 5, le, reply);
    if (*response_length < n) {
        *response_length = n;
        return finish(E_INSUFFICIENT_BUFFER);
    }
    memcpy(response, reply, n);
    *response_length = n;
    return finish(OK);
}

uint32_t SCardControl(int32_t handle, int32_t code, const unsigned char *in, int32_t in_length, unsigned char *out,
                      int32_t out_length, int32_t *returned) {
    Card *card;
    unsigned char reply[8] = {0x90, 0x00};
    int n = 2;
    pthread_mutex_lock(&lock);
    if (!(card = find_card(handle))) return finish(E_INVALID_HANDLE);
    if (code == 3225264) {
        if (!escape(card, in, in_length, reply, &n)) return finish(E_INVALID_PARAMETER);
    } else if (code != 3219504) return finish(E_UNSUPPORTED_FEATURE);
    if (out_length < n) return finish(E_INSUFFICIENT_BUFFER);
    memcpy(out, reply, n);
    *returned = n;
    return finish(OK);
}

static const char *error_name(uint32_t code) {
    switch (code) {
    case E_CANCELLED: return "the action was cancelled";
    case E_INVALID_HANDLE: return "the handle is not valid";
    case E_INVALID_PARAMETER: return "a parameter is not valid";
    case E_INSUFFICIENT_BUFFER: return "the buffer is too small";
    case E_UNKNOWN_READER: return "the reader is not known";
    case E_TIMEOUT: return "the time-out ran out";
    case E_NO_SMARTCARD: return "there is no card in the reader";
    case E_INVALID_VALUE: return "a value is not valid";
    case E_UNSUPPORTED_FEATURE: return "the reader does not support this";
    case E_NO_READERS_AVAILABLE: return "no reader is attached";
    case W_UNRESPONSIVE_CARD: return "the card does not answer";
    case W_REMOVED_CARD: return "the card was removed";
    }
    return "unknown error";
}

int32_t FormatMessageA(int32_t flags, const void *source, uint32_t code, int32_t language, char *buffer,
                       int32_t size, void *arguments) {
    int n;
    if (!buffer || size <= 0) return 0;
    n = snprintf(buffer, size, "PC/SC stand-in: %s (0x%08X)", error_name(code), code);
    return n < size ? n : size - 1;
}
