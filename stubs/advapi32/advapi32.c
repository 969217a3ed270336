/* Plain sign-in stand-in for the Windows logon calls (advapi32 LogonUserA, DuplicateToken,
 * RevertToSelf; kernel32 CloseHandle), built into libadvapi32.so. LogonUserA gives the uid of the
 * named local account as its token (domain and password are not checked) and fails for an
 * unknown or missing one; Mono's WindowsIdentity then impersonates that uid. */
#include <pwd.h>
#include <stdint.h>
#include <unistd.h>

int LogonUserA(const char *user, const char *domain, const char *password, int type, int provider, intptr_t *token)
{
    struct passwd *account = user == NULL ? NULL : getpwnam(user);
    if (account == NULL)
        return 0;
    *token = account->pw_uid;
    return 1;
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
