/* Stand-in for the calls the program makes into Windows' advapi32.dll, not Windows: there is no
 * access check. Accounts, file owners and DACL entries are the "account", "owner" and "ace"
 * records of win32.state, and changes are written back to them. A SID is its text form
 * ("S-1-5-32-544") and an ACL is text, one "SID<tab>mask" line per allow entry: the program never
 * looks inside either. Built by stubs/run into libadvapi32.so, which Mono opens for
 * "advapi32.dll". Strings arrive as Mono passes a VB string: UTF-8. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <iconv.h>
#include <unistd.h>
#include "win32.h"

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_SUCH_PRIVILEGE 1313
#define ERROR_NONE_MAPPED 1332
#define OWNER_SECURITY_INFORMATION 0x1
#define DACL_SECURITY_INFORMATION 0x4
#define GRANT_ACCESS 1
#define SET_ACCESS 2
#define REVOKE_ACCESS 4
#define TRUSTEE_IS_SID 0
#define SID_TYPE_ALIAS 4
#define SID_TYPE_WELL_KNOWN_GROUP 5
#define DEFAULT_OWNER "S-1-5-32-544"

typedef struct {
    void *pMultipleTrustee;
    int MultipleTrusteeOperation;
    int TrusteeForm;
    int TrusteeType;
    char *ptstrName;
} TRUSTEE_W;

typedef struct {
    DWORD grfAccessPermissions;
    int grfAccessMode;
    DWORD grfInheritance;
    TRUSTEE_W Trustee;
} EXPLICIT_ACCESS_W;

typedef struct {
    DWORD LowPart;
    int HighPart;
} LUID;

/* The record of this kind whose field 1 is key, compared without case, from index start on. */
static int find_record(state *s, int start, const char *kind, const char *key)
{
    for (int i = start; i < s->count; i++) {
        record *r = &s->records[i];
        if (!r->text && r->count >= 3 && strcmp(r->field[0], kind) == 0 && strcasecmp(r->field[1], key) == 0)
            return i;
    }
    return -1;
}

/* The owner and the DACL of ObjectName, in one block that LocalFree releases. */
int GetNamedSecurityInfoW(const char *pObjectName, int ObjectType, DWORD SecurityInfo, char **ppsidOwner,
                          void **ppsidGroup, char **ppDacl, void **ppSacl, void **ppSecurityDescriptor)
{
    state s;
    size_t size, used;
    char *block, *dacl;
    const char *owner = DEFAULT_OWNER;
    (void)ObjectType;
    if (access(pObjectName, F_OK) != 0)
        return ERROR_FILE_NOT_FOUND;
    state_load(&s);
    int i = find_record(&s, 0, "owner", pObjectName);
    if (i >= 0)
        owner = s.records[i].field[2];
    size = strlen(owner) + 2;
    for (i = find_record(&s, 0, "ace", pObjectName); i >= 0; i = find_record(&s, i + 1, "ace", pObjectName))
        if (s.records[i].count >= 4)
            size += strlen(s.records[i].field[2]) + strlen(s.records[i].field[3]) + 2;
    block = malloc(size);
    strcpy(block, owner);
    dacl = block + strlen(owner) + 1;
    used = 0;
    dacl[0] = '\0';
    for (i = find_record(&s, 0, "ace", pObjectName); i >= 0; i = find_record(&s, i + 1, "ace", pObjectName))
        if (s.records[i].count >= 4)
            used += sprintf(dacl + used, "%s\t%s\n", s.records[i].field[2], s.records[i].field[3]);
    state_free(&s);
    if (ppsidOwner)
        *ppsidOwner = SecurityInfo & OWNER_SECURITY_INFORMATION ? block : NULL;
    if (ppDacl)
        *ppDacl = SecurityInfo & DACL_SECURITY_INFORMATION ? dacl : NULL;
    if (ppsidGroup)
        *ppsidGroup = NULL;
    if (ppSacl)
        *ppSacl = NULL;
    *ppSecurityDescriptor = block;
    return 0;
}

int SetNamedSecurityInfoW(const char *pObjectName, int ObjectType, DWORD SecurityInfo, const char *psidOwner,
                          const void *psidGroup, const char *pDacl, const void *pSacl)
{
    state s;
    int i;
    (void)ObjectType; (void)psidGroup; (void)pSacl;
    if (access(pObjectName, F_OK) != 0)
        return ERROR_FILE_NOT_FOUND;
    if ((SecurityInfo & OWNER_SECURITY_INFORMATION && !psidOwner) || (SecurityInfo & DACL_SECURITY_INFORMATION && !pDacl))
        return ERROR_INVALID_PARAMETER;
    state_load(&s);
    if (SecurityInfo & OWNER_SECURITY_INFORMATION) {
        const char *fields[] = { "owner", pObjectName, psidOwner };
        i = find_record(&s, 0, "owner", pObjectName);
        if (i >= 0)
            state_set_field(&s.records[i], 2, psidOwner);
        else
            state_add(&s, 3, fields);
    }
    if (SecurityInfo & DACL_SECURITY_INFORMATION) {
        while ((i = find_record(&s, 0, "ace", pObjectName)) >= 0)
            state_remove(&s, i);
        for (const char *line = pDacl; *line; ) {
            char sid[256], mask[16];
            const char *fields[] = { "ace", pObjectName, sid, mask };
            const char *end = strchr(line, '\n');
            if (sscanf(line, "%255[^\t]\t%15[^\n]", sid, mask) == 2)
                state_add(&s, 4, fields);
            line = end ? end + 1 : line + strlen(line);
        }
    }
    i = state_save(&s) ? 0 : ERROR_INVALID_PARAMETER;
    state_free(&s);
    return i;
}

/* Merges the explicit entries into OldAcl: GRANT_ACCESS adds the rights to the trustee's entry,
 * SET_ACCESS replaces them, REVOKE_ACCESS removes the trustee's entries. */
int SetEntriesInAclW(DWORD cCountOfExplicitEntries, const EXPLICIT_ACCESS_W *pListOfExplicitEntries,
                     const char *OldAcl, char **NewAcl)
{
    struct entry { char sid[256]; DWORD mask; } *entries = NULL;
    int count = 0;
    size_t used = 0;
    for (const char *line = OldAcl; line && *line; ) {
        const char *end = strchr(line, '\n');
        entries = realloc(entries, (count + 1) * sizeof(struct entry));
        if (sscanf(line, "%255[^\t]\t%x", entries[count].sid, &entries[count].mask) == 2)
            count++;
        line = end ? end + 1 : line + strlen(line);
    }
    for (DWORD e = 0; e < cCountOfExplicitEntries; e++) {
        const EXPLICIT_ACCESS_W *access = &pListOfExplicitEntries[e];
        const char *sid = access->Trustee.ptstrName;
        int found = -1;
        if (access->Trustee.TrusteeForm != TRUSTEE_IS_SID || !sid || strlen(sid) > 255 ||
            (access->grfAccessMode != GRANT_ACCESS && access->grfAccessMode != SET_ACCESS &&
             access->grfAccessMode != REVOKE_ACCESS)) {
            free(entries);
            return ERROR_INVALID_PARAMETER;
        }
        for (int i = 0; i < count; i++) {
            if (strcasecmp(entries[i].sid, sid) != 0)
                continue;
            if (found < 0 && access->grfAccessMode == GRANT_ACCESS) {
                found = i;
                continue;
            }
            memmove(&entries[i], &entries[i + 1], (count - i - 1) * sizeof(struct entry));
            count--;
            i--;
        }
        if (access->grfAccessMode == REVOKE_ACCESS)
            continue;
        if (found < 0) {
            entries = realloc(entries, (count + 1) * sizeof(struct entry));
            found = count++;
            strcpy(entries[found].sid, sid);
            entries[found].mask = 0;
        }
        entries[found].mask |= access->grfAccessPermissions;
    }
    *NewAcl = malloc(count * (256 + 10) + 1);
    if (!*NewAcl) {
        free(entries);
        return ERROR_NOT_ENOUGH_MEMORY;
    }
    (*NewAcl)[0] = '\0';
    for (int i = 0; i < count; i++)
        used += sprintf(*NewAcl + used, "%s\t%x\n", entries[i].sid, entries[i].mask);
    free(entries);
    return 0;
}

BOOL AllocateAndInitializeSid(const unsigned char *pIdentifierAuthority, unsigned char nSubAuthorityCount,
                              DWORD s0, DWORD s1, DWORD s2, DWORD s3, DWORD s4, DWORD s5, DWORD s6,
                              DWORD s7, char **pSid)
{
    DWORD sub[] = { s0, s1, s2, s3, s4, s5, s6, s7 };
    unsigned long long authority = 0;
    size_t used;
    if (nSubAuthorityCount > 8)
        return fail(ERROR_INVALID_PARAMETER);
    for (int i = 0; i < 6; i++)
        authority = authority << 8 | pIdentifierAuthority[i];
    *pSid = malloc(32 + 11 * 8);
    used = sprintf(*pSid, "S-1-%llu", authority);
    for (int i = 0; i < nSubAuthorityCount; i++)
        used += sprintf(*pSid + used, "-%u", sub[i]);
    errno = 0;
    return 1;
}

void *FreeSid(void *pSid)
{
    free(pSid);
    return NULL;
}

/* Whether text and its null fit a caller's buffer, whose size is in bytes of UTF-8, the form in which
 * Mono hands the buffer over. */
static int fits(const char *text, DWORD size)
{
    return strlen(text) + 1 <= size;
}

/* Answers a lookup from the account record r (NULL: none matched): its field `first`, the name or
 * the SID, into Out and its domain into Domain, with the sizes Windows gives back (a SID's counts
 * its null, a name's doesn't), or ERROR_INSUFFICIENT_BUFFER with the sizes needed. Frees s. */
static BOOL answer(state *s, record *r, int first, char *Out, DWORD *cbOut, char *Domain, DWORD *cchDomain, int *peUse)
{
    int code = !r ? ERROR_NONE_MAPPED
             : fits(r->field[first], *cbOut) && fits(r->field[2], *cchDomain) ? 0 : ERROR_INSUFFICIENT_BUFFER;
    if (code == ERROR_INSUFFICIENT_BUFFER) {
        *cbOut = strlen(r->field[first]) + 1;
        *cchDomain = strlen(r->field[2]) + 1;
    } else if (code == 0) {
        strcpy(Out, r->field[first]);
        strcpy(Domain, r->field[2]);
        *cbOut = strlen(Out) + (first == 1);
        *cchDomain = strlen(Domain);
        *peUse = strncmp(r->field[1], "S-1-5-32-", 9) == 0 ? SID_TYPE_ALIAS : SID_TYPE_WELL_KNOWN_GROUP;
    }
    state_free(s);
    if (code)
        return fail(code);
    errno = 0;
    return 1;
}

BOOL LookupAccountSidW(const void *lpSystemName, const char *Sid, char *Name, DWORD *cchName,
                       char *ReferencedDomainName, DWORD *cchReferencedDomainName, int *peUse)
{
    state s;
    (void)lpSystemName;
    state_load(&s);
    int i = Sid ? find_record(&s, 0, "account", Sid) : -1;
    record *r = i >= 0 && s.records[i].count >= 4 ? &s.records[i] : NULL;
    return answer(&s, r, 3, Name, cchName, ReferencedDomainName, cchReferencedDomainName, peUse);
}

/* lpAccountName is "DOMAIN\NAME", or NAME alone, in UTF-16 (the program declares it LPWStr). */
BOOL LookupAccountNameW(const void *lpSystemName, const unsigned short *lpAccountNameW, char *Sid, DWORD *cbSid,
                        char *ReferencedDomainName, DWORD *cchReferencedDomainName, int *peUse)
{
    state s;
    record *r = NULL;
    char name[1024] = "", *lpAccountName = name, *out = name;
    size_t in_left = 0, out_left = sizeof(name) - 1;
    iconv_t utf16 = iconv_open("UTF-8", "UTF-16LE");
    while (lpAccountNameW && lpAccountNameW[in_left / 2])
        in_left += 2;
    iconv(utf16, (char **)&lpAccountNameW, &in_left, &out, &out_left);
    iconv_close(utf16);
    *out = '\0';
    const char *slash = strchr(lpAccountName, '\\');
    (void)lpSystemName;
    state_load(&s);
    for (int i = 0; *lpAccountName && i < s.count && !r; i++) {
        record *a = &s.records[i];
        if (a->text || a->count < 4 || strcmp(a->field[0], "account") != 0)
            continue;
        if (slash ? strlen(a->field[2]) == (size_t)(slash - lpAccountName) &&
                        strncasecmp(a->field[2], lpAccountName, slash - lpAccountName) == 0 &&
                        strcasecmp(a->field[3], slash + 1) == 0
                  : strcasecmp(a->field[3], lpAccountName) == 0)
            r = a;
    }
    return answer(&s, r, 1, Sid, cbSid, ReferencedDomainName, cchReferencedDomainName, peUse);
}

BOOL OpenProcessToken(void *ProcessHandle, DWORD DesiredAccess, void **TokenHandle)
{
    (void)DesiredAccess;
    *TokenHandle = ProcessHandle;
    errno = 0;
    return 1;
}

/* The two privileges the program asks for, with the LUIDs Windows gives them. */
BOOL LookupPrivilegeValueW(const void *lpSystemName, const char *lpName, LUID *lpLuid)
{
    (void)lpSystemName;
    lpLuid->HighPart = 0;
    if (strcmp(lpName, "SeTakeOwnershipPrivilege") == 0)
        lpLuid->LowPart = 9;
    else if (strcmp(lpName, "SeRestorePrivilege") == 0)
        lpLuid->LowPart = 18;
    else
        return fail(ERROR_NO_SUCH_PRIVILEGE);
    errno = 0;
    return 1;
}

BOOL AdjustTokenPrivileges(void *TokenHandle, BOOL DisableAllPrivileges, const void *NewState,
                           DWORD BufferLength, void *PreviousState, DWORD *ReturnLength)
{
    (void)TokenHandle; (void)DisableAllPrivileges; (void)NewState; (void)BufferLength;
    (void)PreviousState; (void)ReturnLength;
    errno = 0;
    return 1;
}
