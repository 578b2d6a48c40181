/* Stand-in for user32.dll's DDEML, built into libuser32.so, which Mono loads for "user32.dll"
 * when it lies beside DdePlug.exe (or the test assembly). It is two things:
 *  - the DDEML client calls that Dde_Agent.vb makes, and only those, with its Declare signatures;
 *  - a plain stand-in for the market-data DDE server at the other end. A service and topic pair
 *    is running while its table "<service>.<topic>.txt" exists in the working folder, one
 *    "item=value" line an item. A request answers the item's current value from the table as
 *    CF_TEXT with its terminating zero byte; an advise loop is fed by this library's own thread,
 *    which rereads the table a few times a second and calls the client's callback with
 *    XTYP_ADVDATA for each advised item whose value changed, while callbacks are enabled. As in
 *    DDEML, the item string handle given to the callback is the library's: it may be read, not freed.
 * No lock is held while a callback runs, so it may call back into this library. */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define XTYP_ADVDATA 0x4010
#define XTYP_ADVSTART 0x1030
#define XTYP_ADVSTOP 0x8040
#define XTYP_REQUEST 0x20B0
#define CF_TEXT 1
#define EC_DISABLE 8
#define DMLERR_DLL_NOT_INITIALIZED 0x4003
#define DMLERR_INVALIDPARAMETER 0x4006
#define DMLERR_NOTPROCESSED 0x4009
#define DMLERR_NO_CONV_ESTABLISHED 0x400A
#define DMLERR_SYS_ERROR 0x400F
#define MAX_INST 16
#define MAX_CONV 16

typedef void *(*DdeCallback)(int, int, void *, void *, void *, void *, void *, void *);

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int polling;

/* idInst is the slot's index + 1. */
static struct { int used, err; DdeCallback cb; } inst[MAX_INST];

/* A string handle is the slot's index + 1; one slot a string, counted. */
static struct str { char *s; int refs; } *strs;
static int nstrs;

/* An hConv is the slot's index + 1; inst is 0 while the slot is free. */
struct advise { char *item, *last; void *hsz; };
static struct conv {
    int inst, enabled, nitems;
    char table[1024];
    void *topic;
    struct advise *items;
} conv[MAX_CONV];

struct data { int size; char bytes[]; };

static int inst_ok(int id) { return id >= 1 && id <= MAX_INST && inst[id - 1].used; }

static struct conv *conv_of(void *h)
{
    size_t i = (size_t)h;
    return i >= 1 && i <= MAX_CONV && conv[i - 1].inst ? &conv[i - 1] : NULL;
}

static const char *str_of(void *h)
{
    size_t i = (size_t)h;
    return i >= 1 && i <= (size_t)nstrs && strs[i - 1].refs ? strs[i - 1].s : NULL;
}

static void *str_handle(const char *s)
{
    int i, free_slot = -1;
    for (i = 0; i < nstrs; i++) {
        if (strs[i].refs && strcmp(strs[i].s, s) == 0) {
            strs[i].refs++;
            return (void *)(size_t)(i + 1);
        }
        if (!strs[i].refs && free_slot < 0) free_slot = i;
    }
    if (free_slot < 0) {
        strs = realloc(strs, (nstrs + 1) * sizeof *strs);
        free_slot = nstrs++;
    }
    strs[free_slot].s = strdup(s);
    strs[free_slot].refs = 1;
    return (void *)(size_t)(free_slot + 1);
}

static int str_release(void *h)
{
    int ok = str_of(h) != NULL;
    if (ok && --strs[(size_t)h - 1].refs == 0) free(strs[(size_t)h - 1].s);
    return ok;
}

static void *data_new(const char *value)
{
    int n = strlen(value) + 1;
    struct data *d = malloc(sizeof *d + n);
    d->size = n;
    memcpy(d->bytes, value, n);
    return d;
}

/* The server's side: the item's current value from the table, or 0 when it has none. */
static int table_value(const char *table, const char *item, char *value, int max)
{
    char line[2048];
    int found = 0, n = strlen(item);
    FILE *f = fopen(table, "r");
    if (!f) return 0;
    while (!found && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (strncmp(line, item, n) == 0 && line[n] == '=') {
            snprintf(value, max, "%s", line + n + 1);
            found = 1;
        }
    }
    fclose(f);
    return found;
}

static void conv_free(struct conv *c)
{
    int i;
    for (i = 0; i < c->nitems; i++) {
        free(c->items[i].item);
        free(c->items[i].last);
        str_release(c->items[i].hsz);
    }
    free(c->items);
    c->items = NULL;
    c->nitems = c->inst = 0;
}

/* One round of the advise loops: each changed value goes to the client's callback. */
static void *deliver(void *unused)
{
    char value[1024];
    int i, k;
    for (i = 0; i < MAX_CONV; i++)
        for (k = 0;; k++) {
            struct conv *c = &conv[i];
            DdeCallback cb;
            void *hsz, *data;
            pthread_mutex_lock(&lock);
            if (!c->inst || k >= c->nitems) {
                pthread_mutex_unlock(&lock);
                break;
            }
            if (!c->enabled || !table_value(c->table, c->items[k].item, value, sizeof value)
                || strcmp(value, c->items[k].last) == 0) {
                pthread_mutex_unlock(&lock);
                continue;
            }
            free(c->items[k].last);
            c->items[k].last = strdup(value);
            cb = inst[c->inst - 1].cb;
            /* The advise loop holds its item handle; one more reference is held for the
             * callback, as the loop may be stopped meanwhile. */
            hsz = c->items[k].hsz;
            if (str_of(hsz)) strs[(size_t)hsz - 1].refs++;
            data = data_new(value);
            pthread_mutex_unlock(&lock);
            cb(XTYP_ADVDATA, CF_TEXT, (void *)(size_t)(i + 1), c->topic, hsz, data, NULL, NULL);
            free(data);
            pthread_mutex_lock(&lock);
            str_release(hsz);
            pthread_mutex_unlock(&lock);
        }
    return NULL;
}

/* Feeds the advise loops; ends by itself once no instance is left. Each round runs on a thread
 * of its own that then ends, so that no thread the runtime has seen outlives the round and keeps
 * the process from exiting. */
static void *poll_tables(void *unused)
{
    int i, live;
    pthread_t t;
    for (;;) {
        usleep(200000);
        pthread_mutex_lock(&lock);
        for (live = i = 0; i < MAX_INST; i++) live |= inst[i].used;
        if (!live) polling = 0;
        pthread_mutex_unlock(&lock);
        if (!live) return NULL;
        if (pthread_create(&t, NULL, deliver, NULL) == 0) pthread_join(t, NULL);
    }
}

int DdeInitialize(int *pidInst, DdeCallback pfnCallback, int afCmd, int ulRes)
{
    int i;
    pthread_t t;
    if (!pfnCallback) return DMLERR_INVALIDPARAMETER;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAX_INST && inst[i].used; i++)
        ;
    if (i == MAX_INST) {
        pthread_mutex_unlock(&lock);
        return DMLERR_SYS_ERROR;
    }
    inst[i].used = 1;
    inst[i].err = 0;
    inst[i].cb = pfnCallback;
    *pidInst = i + 1;
    if (!polling && pthread_create(&t, NULL, poll_tables, NULL) == 0) {
        pthread_detach(t);
        polling = 1;
    }
    pthread_mutex_unlock(&lock);
    return 0;
}

int DdeUninitialize(int idInst)
{
    int i, ok;
    pthread_mutex_lock(&lock);
    ok = inst_ok(idInst);
    if (ok) {
        for (i = 0; i < MAX_CONV; i++)
            if (conv[i].inst == idInst) conv_free(&conv[i]);
        inst[idInst - 1].used = 0;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

int DdeGetLastError(int idInst)
{
    int err = DMLERR_DLL_NOT_INITIALIZED;
    pthread_mutex_lock(&lock);
    if (inst_ok(idInst)) {
        err = inst[idInst - 1].err;
        inst[idInst - 1].err = 0;
    }
    pthread_mutex_unlock(&lock);
    return err;
}

void *DdeCreateStringHandle(int idInst, const char *psz, int iCodePage)
{
    void *h = NULL;
    pthread_mutex_lock(&lock);
    if (inst_ok(idInst) && psz) h = str_handle(psz);
    pthread_mutex_unlock(&lock);
    return h;
}

int DdeFreeStringHandle(int idInst, void *hsz)
{
    int ok;
    pthread_mutex_lock(&lock);
    ok = str_release(hsz);
    pthread_mutex_unlock(&lock);
    return ok;
}

int DdeQueryString(int idInst, void *hsz, char *psz, int cchMax, int iCodePage)
{
    int n = 0;
    const char *s;
    pthread_mutex_lock(&lock);
    s = str_of(hsz);
    if (s && psz && cchMax > 0) {
        snprintf(psz, cchMax, "%s", s);
        n = strlen(psz);
    } else if (s) {
        n = strlen(s);
    }
    pthread_mutex_unlock(&lock);
    return n;
}

void *DdeConnect(int idInst, void *hszService, void *hszTopic, void *pCC)
{
    int i;
    char table[1024];
    void *h = NULL;
    pthread_mutex_lock(&lock);
    if (inst_ok(idInst) && str_of(hszService) && str_of(hszTopic)) {
        snprintf(table, sizeof table, "%s.%s.txt", str_of(hszService), str_of(hszTopic));
        for (i = 0; i < MAX_CONV && conv[i].inst; i++)
            ;
        if (access(table, R_OK) == 0 && i < MAX_CONV) {
            conv[i].inst = idInst;
            conv[i].enabled = 1;
            conv[i].topic = hszTopic;
            strcpy(conv[i].table, table);
            h = (void *)(size_t)(i + 1);
        } else {
            inst[idInst - 1].err = DMLERR_NO_CONV_ESTABLISHED;
        }
    }
    pthread_mutex_unlock(&lock);
    return h;
}

int DdeDisconnect(void *hConv)
{
    struct conv *c;
    pthread_mutex_lock(&lock);
    c = conv_of(hConv);
    if (c) conv_free(c);
    pthread_mutex_unlock(&lock);
    return c != NULL;
}

int DdeEnableCallback(int idInst, void *hConv, int wCmd)
{
    int i, ok;
    pthread_mutex_lock(&lock);
    ok = inst_ok(idInst);
    for (i = 0; ok && i < MAX_CONV; i++)
        if (conv[i].inst == idInst && (!hConv || (size_t)hConv == (size_t)i + 1))
            conv[i].enabled = wCmd != EC_DISABLE;
    pthread_mutex_unlock(&lock);
    return ok;
}

/* Every transaction here is synchronous, so none is left to abandon. */
int DdeAbandonTransaction(int idInst, void *hConv, int idTransaction)
{
    int ok;
    pthread_mutex_lock(&lock);
    ok = inst_ok(idInst);
    pthread_mutex_unlock(&lock);
    return ok;
}

void *DdeClientTransaction(void *pData, int cbData, void *hConv, void *hszItem, int wFmt,
                           int wType, int dwTimeout, int *pdwResult)
{
    char value[1024];
    const char *item;
    void *result = NULL;
    int i, err = 0;
    struct conv *c;
    pthread_mutex_lock(&lock);
    c = conv_of(hConv);
    item = str_of(hszItem);
    if (pdwResult) *pdwResult = 0;
    if (!c) {
        pthread_mutex_unlock(&lock);
        return NULL;
    }
    for (i = 0; i < c->nitems && strcmp(c->items[i].item, item ? item : "") != 0; i++)
        ;
    if (!item || wFmt != CF_TEXT) {
        err = DMLERR_INVALIDPARAMETER;
    } else if (wType == XTYP_ADVSTOP) {
        if (i < c->nitems) {
            free(c->items[i].item);
            free(c->items[i].last);
            str_release(c->items[i].hsz);
            c->items[i] = c->items[--c->nitems];
            result = (void *)1;
        } else {
            err = DMLERR_NOTPROCESSED;
        }
    } else if (!table_value(c->table, item, value, sizeof value)) {
        err = DMLERR_NOTPROCESSED;
    } else if (wType == XTYP_REQUEST) {
        result = data_new(value);
    } else if (wType == XTYP_ADVSTART) {
        if (i == c->nitems) {
            c->items = realloc(c->items, (c->nitems + 1) * sizeof *c->items);
            c->items[c->nitems].item = strdup(item);
            c->items[c->nitems].hsz = str_handle(item);
            c->items[c->nitems++].last = strdup(value);
        }
        result = (void *)1;
    } else {
        err = DMLERR_NOTPROCESSED;
    }
    if (err) inst[c->inst - 1].err = err;
    pthread_mutex_unlock(&lock);
    return result;
}

int DdeGetData(void *hData, unsigned char *pDst, int cbMax, int cbOff)
{
    struct data *d = hData;
    int n;
    if (!d) return 0;
    if (!pDst) return d->size;
    n = d->size - cbOff < cbMax ? d->size - cbOff : cbMax;
    if (n <= 0) return 0;
    memcpy(pDst, d->bytes + cbOff, n);
    return n;
}

int DdeFreeDataHandle(void *hData)
{
    free(hData);
    return hData != NULL;
}
