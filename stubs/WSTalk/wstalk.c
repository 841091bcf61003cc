/*
 * Stand-in for WSTalk.DLL, the driver of the Ruddweigh 600 and 700 weigh scales, which can't be
 * had here. Built by gcc into a shared library named WSTalk.DLL beside saltbush.exe. It holds only
 * the entry points that saltbush calls. The scales' memory is the text file that the environment
 * variable WSTALK_STORE names, one line a session or a record, its fields separated by '|':
 *   S|2026-12-01 08:30:00|session name
 *   R|2026-12-01 08:31:00|EID digits|visual tag|weight in tenths of a kg|condition|notes
 * Records belong to the session above them; other lines are kept as they are.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define END_OF_DATA 1
#define SUCCESS 0
#define ERR_NO_PORT -3
#define ERR_INTERNAL -4
#define ERR_INVALID_PARAM -5
#define ERR_NOT_INITTED -6
#define SUBCMD_SPECIFIC 0
#define SUBCMD_FROM 1

typedef struct { int32_t dateTime; char name[18]; } commsWeighSession;
typedef struct { uint8_t eTag[8]; } electronicTag;
typedef struct {
    int32_t dateTime;
    electronicTag eTag;
    char pTag[8];
    int32_t aweight;
    uint8_t condition;
    char text[14];
} weightRecord;

/* The store's lines, and each session's line, the line after its last record, date and name. */
static char **lines;
static int nlines, loaded;
static struct { int line, end; int32_t date; char name[18]; } *sess;
static int nsess;
/* The session last listed, and the session and line last retrieved. */
static int listed = -1, cur_s = -1, cur_line;

/* Packs "yyyy-mm-dd hh:mm:ss" as seconds since 2000 with 31-day months. */
static int32_t pack(const char *s)
{
    int y, mo, d, h, mi, se;
    if (sscanf(s, "%d-%d-%d %d:%d:%d", &y, &mo, &d, &h, &mi, &se) != 6)
        return 0;
    return ((mi + (h + (d - 1 + (mo - 1 + (y - 2000) * 12) * 31) * 24) * 60) * 60) + se;
}

/* Copies field n (from 0) of a line into out, cut to size - 1 characters and NUL-terminated. */
static void field(const char *line, int n, char *out, size_t size)
{
    size_t len;
    while (n-- > 0 && line && (line = strchr(line, '|')))
        line++;
    len = line ? strcspn(line, "|\r\n") : 0;
    if (len >= size)
        len = size - 1;
    memset(out, 0, size);
    if (len)
        memcpy(out, line, len);
}

static void unload(void)
{
    for (int i = 0; i < nlines; i++)
        free(lines[i]);
    free(lines);
    free(sess);
    lines = NULL;
    sess = NULL;
    nlines = nsess = loaded = 0;
    listed = cur_s = -1;
}

static int load(void)
{
    const char *path = getenv("WSTALK_STORE");
    FILE *f = path ? fopen(path, "r") : NULL;
    char buf[1024], date[32];

    unload();
    if (!f)
        return ERR_NO_PORT;
    while (fgets(buf, sizeof buf, f)) {
        lines = realloc(lines, (nlines + 1) * sizeof *lines);
        lines[nlines] = strdup(buf);
        if (strncmp(buf, "S|", 2) == 0) {
            sess = realloc(sess, (nsess + 1) * sizeof *sess);
            sess[nsess].line = nlines;
            field(buf, 1, date, sizeof date);
            sess[nsess].date = pack(date);
            field(buf, 2, sess[nsess].name, sizeof sess[nsess].name);
            if (nsess > 0)
                sess[nsess - 1].end = nlines;
            nsess++;
        }
        nlines++;
    }
    if (nsess > 0)
        sess[nsess - 1].end = nlines;
    fclose(f);
    loaded = 1;
    return SUCCESS;
}

/* The first session whose date is at or after the given one; nsess when there is none. */
static int from(int32_t date)
{
    int i = 0;
    while (i < nsess && sess[i].date < date)
        i++;
    return i;
}

int StdFindScales(int32_t portNo)
{
    return load();
}

int StdClosedown(void)
{
    unload();
    return SUCCESS;
}

/* With a pivot, the first session from its date, written into the pivot too; else the next. */
int StdListWeighSessions(commsWeighSession *session, commsWeighSession *pivot, int32_t compare)
{
    if (!loaded)
        return ERR_NOT_INITTED;
    if (pivot && compare != SUBCMD_FROM)
        return ERR_INVALID_PARAM;
    listed = pivot ? from(pivot->dateTime) : listed + 1;
    if (listed >= nsess)
        return END_OF_DATA;
    session->dateTime = sess[listed].date;
    memcpy(session->name, sess[listed].name, sizeof session->name);
    if (pivot)
        *pivot = *session;
    return SUCCESS;
}

/* Packs up to 16 digits, right-aligned and zero-padded, two BCD digits a byte, high digit first. */
static void packEID(const char *digits, uint8_t *tag)
{
    size_t n = strlen(digits);
    if (n > 16) {
        digits += n - 16;
        n = 16;
    }
    memset(tag, 0, 8);
    for (size_t i = 0; i < n; i++) {
        size_t pos = 16 - n + i;
        tag[pos / 2] |= (uint8_t)((digits[i] - '0') << (pos % 2 ? 0 : 4));
    }
}

/* With a session, the first record of the first session from its date; else the next record. */
int StdRetrieveWeighSession(weightRecord *weight, commsWeighSession *session, int32_t compare)
{
    char f[32];
    const char *l;

    if (!loaded)
        return ERR_NOT_INITTED;
    if (session) {
        if (compare != SUBCMD_FROM)
            return ERR_INVALID_PARAM;
        cur_s = from(session->dateTime);
        if (cur_s >= nsess)
            return END_OF_DATA;
        cur_line = sess[cur_s].line;
    } else if (cur_s < 0 || cur_s >= nsess) {
        return END_OF_DATA;
    }
    while (++cur_line < sess[cur_s].end) {
        l = lines[cur_line];
        if (strncmp(l, "R|", 2) != 0)
            continue;
        memset(weight, 0, sizeof *weight);
        field(l, 1, f, sizeof f);
        weight->dateTime = pack(f);
        field(l, 2, f, sizeof f);
        packEID(f, weight->eTag.eTag);
        field(l, 3, weight->pTag, sizeof weight->pTag);
        field(l, 4, f, sizeof f);
        weight->aweight = atoi(f);
        field(l, 5, f, sizeof f);
        weight->condition = (uint8_t)atoi(f);
        field(l, 6, weight->text, sizeof weight->text);
        return SUCCESS;
    }
    cur_line = sess[cur_s].end;
    return END_OF_DATA;
}

/* Removes the session of that date and name, with its records, from the store. */
int StdEraseWeighSession(commsWeighSession *session, int32_t compare)
{
    FILE *f;
    int i;

    if (!loaded)
        return ERR_NOT_INITTED;
    if (compare != SUBCMD_SPECIFIC)
        return ERR_INVALID_PARAM;
    for (i = 0; i < nsess; i++)
        if (sess[i].date == session->dateTime && strncmp(sess[i].name, session->name, sizeof sess[i].name) == 0)
            break;
    if (i == nsess)
        return ERR_INVALID_PARAM;
    f = fopen(getenv("WSTALK_STORE"), "w");
    if (!f)
        return ERR_INTERNAL;
    for (int j = 0; j < nlines; j++)
        if (j < sess[i].line || j >= sess[i].end)
            fputs(lines[j], f);
    fclose(f);
    return load();
}

/* Writes the tag's 16 digits and a NUL into s. */
int StdUnpackEID(electronicTag *eTag, char *s)
{
    if (!loaded)
        return ERR_NOT_INITTED;
    for (int i = 0; i < 16; i++)
        s[i] = (char)('0' + (i % 2 ? eTag->eTag[i / 2] & 15 : eTag->eTag[i / 2] >> 4));
    s[16] = 0;
    return SUCCESS;
}
