/* Stand-in for UhhDLL, the audit history writer: each handle is a folder, a file root name and a
   channel; messages are appended as lines "UTC time<TAB>channel<TAB>category<TAB>message" to
   <folder>/<root>.uhh, and LogData marks the end of a transaction with a "DATA" line. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

typedef struct { uint32_t dwLowDateTime, dwHighDateTime; } FILETIME;
typedef struct { char sPath[1024]; char sChannel[256]; FILE *pFile; } UHH;

#define MAX_UHH 16
static UHH s_Uhh[MAX_UHH];
static int s_iCount;

static UHH *Get(int h)
{
    return (h > 0 && h <= s_iCount) ? &s_Uhh[h - 1] : NULL;
}

static FILE *Open(UHH *p)
{
    if (!p->pFile)
        p->pFile = fopen(p->sPath, "a");
    return p->pFile;
}

int uhh_OpenUhh(const char *sDirectory, const char *sFileRootName, const char *sChannelName)
{
    if (s_iCount == MAX_UHH)
        return 0;
    UHH *p = &s_Uhh[s_iCount];
    snprintf(p->sPath, sizeof p->sPath, "%s/%s.uhh", sDirectory, sFileRootName);
    for (char *c = p->sPath; *c; c++)
        if (*c == '\\')
            *c = '/';
    snprintf(p->sChannel, sizeof p->sChannel, "%s", sChannelName);
    p->pFile = NULL;
    return ++s_iCount;
}

int uhh_LogMessage(int h, const char *sMessage, int iCategory, FILETIME *pft)
{
    UHH *p = Get(h);
    if (!p || !Open(p))
        return -1;
    uint64_t t = ((uint64_t)pft->dwHighDateTime << 32) | pft->dwLowDateTime;
    time_t tSecs = (time_t)((t - 116444736000000000ULL) / 10000000ULL);
    char sTime[32];
    strftime(sTime, sizeof sTime, "%Y-%m-%d %H:%M:%S", gmtime(&tSecs));
    fprintf(p->pFile, "%s\t%s\t%d\t%s\n", sTime, p->sChannel, iCategory, sMessage);
    return 0;
}

int uhh_LogData(int h, int boolData)
{
    UHH *p = Get(h);
    if (!p || !Open(p))
        return -1;
    fprintf(p->pFile, "DATA\t%s\t%d\n", p->sChannel, boolData);
    return 0;
}

int uhh_CloseFile(int h)
{
    UHH *p = Get(h);
    if (!p)
        return -1;
    if (p->pFile)
        fclose(p->pFile);
    p->pFile = NULL;
    return 0;
}
