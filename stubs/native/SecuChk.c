/*
 * Stand-in for SecuChk.dll (the licence-check library declared in src/modCommon.vb).
 * It is a licence server that ALWAYS REFUSES: no key is ever made, looked for or accepted.
 * Behaviour is derived only from the callers in src/:
 *   - SecurityLoginVB: callers (ATVService.MaterialsAndLicensing.vb, CheckOutAppLicense) treat 0 as "licensed";
 *     this returns 1012, the code the callers use for a failed licence check.
 *   - GetKeyTypeSetting: 0 = no key type (matches none of the HASP-SINGLE/NETWORK/LM cases 1..3,
 *     so LicenseError never offers the 1013 wait-and-retry loop).
 *   - GetHaspLastStatus / GetLMStatus: -1 = failure / no key / no server.
 *   - GetLMMessage: writes a short "no licence server" text into the caller's VBByRefStr buffer
 *     (the callers pass Space(256)) and returns the number of characters written.
 *   - SetBJACPath, SecurityLogout, AppLogout: do nothing.
 */
#include <string.h>

#define LICENCE_REFUSED 1012

int SecurityLoginVB(int service) { (void)service; return LICENCE_REFUSED; }
void SecurityLogout(void) { }
void AppLogout(int appType) { (void)appType; }
int GetKeyTypeSetting(void) { return 0; }
int GetHaspLastStatus(void) { return -1; }
int GetLMStatus(void) { return -1; }
void SetBJACPath(char *path) { (void)path; }

/* VBByRefStr: the runtime passes a char* to a buffer holding the caller's string. Its
 * capacity is the current string length, so never write past strlen(buf), and write no
 * terminator: the remaining padding is left as it was, and the return value says how many
 * characters are meaningful (callers do Mid(buf, 1, n)). */
int GetLMMessage(char *buf)
{
    static const char msg[] = "No licence server is available (stand-in SecuChk: licences are always refused).";
    size_t cap, n;
    if (buf == NULL)
        return 0;
    cap = strlen(buf);
    n = sizeof(msg) - 1;
    if (n > cap)
        n = cap;
    memcpy(buf, msg, n);
    return (int)n;
}
