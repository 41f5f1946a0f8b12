/* Stand-in for the Windows advapi32.dll and kernel32.dll functions that
   IxmeRa.Controls.Helpers.Security.Impersonation calls, on Linux under Mono, whose
   WindowsIdentity takes a token as a user id. A token is the account's uid, so LogonUserA
   accepts any account that exists on this machine, whatever the password. */
#include <pwd.h>
#include <stdint.h>
#include <unistd.h>

int LogonUserA(const char *user, const char *domain, const char *password, int type, int provider, intptr_t *token)
{
    struct passwd *account = getpwnam(user);
    *token = account ? (intptr_t)account->pw_uid : 0;
    return account != 0;
}

int DuplicateToken(intptr_t token, int level, intptr_t *duplicate)
{
    *duplicate = token;
    return 1;
}

int RevertToSelf(void)
{
    return seteuid(getuid()) == 0;
}

int CloseHandle(intptr_t handle)
{
    return 1;
}
