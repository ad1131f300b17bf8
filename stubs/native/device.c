/* Plain stand-in for the device drivers SecManT800, SecMan5000, SecManVersadac and SecManWinDom
   (built once each, with P set to the function prefix): no instrument is there, so each item's
   revisions are kept here. A download takes the master's DbSequenceNumber as the item's
   configuration revision, under the master's "Exclusive" lock, and tells the audit trail. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define CAT2(a, b) a##_##b
#define CAT(a, b) CAT2(a, b)
#define FN(name) CAT(P, name)
#define STR2(a) #a
#define STR(a) STR2(a)

typedef struct sqlite3 sqlite3;
typedef struct sqlite3_stmt sqlite3_stmt;
int sqlite3_open_v2(const char *, sqlite3 **, int, const char *);
int sqlite3_prepare_v2(sqlite3 *, const char *, int, sqlite3_stmt **, const char **);
int sqlite3_step(sqlite3_stmt *);
int sqlite3_column_int(sqlite3_stmt *, int);
int sqlite3_finalize(sqlite3_stmt *);
int sqlite3_close(sqlite3 *);
#define SQLITE_OPEN_READONLY 1
#define SQLITE_ROW 100

/* A VARIANT holding a BSTR, laid out as Mono reads it: 4-byte byte count before UTF-16 text. */
typedef struct { uint16_t vt, r1, r2, r3; void *pValue; void *pRecord; } VARIANT;

typedef void (*NewTransactionFunc)(void);
typedef void (*LogMessageFunc)(VARIANT *);
typedef int (*GetLockFunc)(VARIANT *, int);
typedef int (*ReleaseLockFunc)(VARIANT *);

#define MAX_ITEMS 256
static struct { int iId, iConfigurationRevision; } s_Items[MAX_ITEMS];
static int s_iItems;
static char s_sPath[1024];
static NewTransactionFunc s_NewTransaction;
static LogMessageFunc s_LogMessage;
static GetLockFunc s_GetLock;
static ReleaseLockFunc s_ReleaseLock;

static void ToVariant(VARIANT *pv, const char *s)
{
    size_t n = strlen(s);
    uint32_t *p = malloc(4 + 2 * n + 2);
    uint16_t *w = (uint16_t *)(p + 1);
    p[0] = (uint32_t)(2 * n);
    for (size_t i = 0; i <= n; i++)
        w[i] = (unsigned char)s[i];
    memset(pv, 0, sizeof *pv);
    pv->vt = 8; /* VT_BSTR */
    pv->pValue = w;
}

static int *Revision(int iId)
{
    for (int i = 0; i < s_iItems; i++)
        if (s_Items[i].iId == iId)
            return &s_Items[i].iConfigurationRevision;
    if (s_iItems == MAX_ITEMS)
        return NULL;
    s_Items[s_iItems].iId = iId;
    s_Items[s_iItems].iConfigurationRevision = -1;
    return &s_Items[s_iItems++].iConfigurationRevision;
}

static int MasterRevision(void)
{
    sqlite3 *db;
    sqlite3_stmt *st;
    int iRev = -1;
    if (sqlite3_open_v2(s_sPath, &db, SQLITE_OPEN_READONLY, NULL) == 0) {
        if (sqlite3_prepare_v2(db, "SELECT DbSequenceNumber FROM Configuration", -1, &st, NULL) == 0) {
            if (sqlite3_step(st) == SQLITE_ROW)
                iRev = sqlite3_column_int(st, 0);
            sqlite3_finalize(st);
        }
    }
    sqlite3_close(db);
    return iRev;
}

int FN(LoadSecManDb)(const char *sSecManDbPath, void *cnSecManDb, NewTransactionFunc fnNewTransaction,
                     LogMessageFunc fnLogMessage, GetLockFunc fnGetLock, ReleaseLockFunc fnReleaseLock)
{
    snprintf(s_sPath, sizeof s_sPath, "%s", sSecManDbPath);
    for (char *c = s_sPath; *c; c++)
        if (*c == '\\')
            *c = '/';
    s_NewTransaction = fnNewTransaction;
    s_LogMessage = fnLogMessage;
    s_GetLock = fnGetLock;
    s_ReleaseLock = fnReleaseLock;
    return 0;
}

int FN(UnLoadSecManDb)(void)
{
    s_iItems = 0;
    return 0;
}

int FN(GetRevision)(int iId, int *piConfigurationRevision, int *piOperationalRevision)
{
    int *piRev = Revision(iId);
    if (!piRev)
        return -2;
    *piConfigurationRevision = *piRev;
    *piOperationalRevision = 0;
    return 0;
}

int FN(Reconcile)(int iId)
{
    return Revision(iId) ? 0 : -2;
}

int FN(Download)(int iId, const char *sSignUserId, const char *sSignPassword, const char *sAuthoriseUserId, const char *sAuthorisePassword)
{
    int *piRev = Revision(iId);
    VARIANT vLock, vMsg;
    char sMsg[128];
    if (!piRev)
        return -2;
    ToVariant(&vLock, "Exclusive");
    if (!s_GetLock(&vLock, 0)) {
        free((uint32_t *)vLock.pValue - 1);
        return -3;
    }
    *piRev = MasterRevision();
    s_ReleaseLock(&vLock);
    free((uint32_t *)vLock.pValue - 1);
    snprintf(sMsg, sizeof sMsg, "%s: item %d holds revision %d", STR(P), iId, *piRev);
    ToVariant(&vMsg, sMsg);
    s_NewTransaction();
    s_LogMessage(&vMsg);
    free((uint32_t *)vMsg.pValue - 1);
    return *piRev < 0 ? -1 : 0;
}

int FN(GetResultText)(int iErr, char *sBuf, int iBufLen)
{
    const char *s = iErr == -1 ? "master SecManDb unreadable" : iErr == -2 ? "too many security items"
                  : iErr == -3 ? "SecManDb is locked" : "success";
    snprintf(sBuf, iBufLen, "%s", s);
    return (int)strlen(sBuf);
}
