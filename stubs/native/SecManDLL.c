/* Plain stand-in for SecManDLL, whose password cipher is not had here: _SecManDLL71@16
   (mapped to SecManDLL71 by SecManSrv.exe.config) hands the stored password back as it is. */
#include <string.h>

int SecManDLL71(const char *sUserId, const char *sEncryptedPassword, char *sDecryptedPassword, int iBufferLen)
{
    int iLen = sEncryptedPassword ? (int)strlen(sEncryptedPassword) : 0;
    if (iLen > iBufferLen - 1)
        iLen = iBufferLen - 1;
    memcpy(sDecryptedPassword, sEncryptedPassword, iLen);
    sDecryptedPassword[iLen] = 0;
    return iLen;
}
