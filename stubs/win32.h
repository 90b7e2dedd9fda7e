/* Stand-in for the parts of Windows the program calls, not Windows: the records of win32.state in
 * the working folder that the advapi32 and setupapi stand-ins read and write back, one record a
 * line, fields split by one tab, '#' starting a comment (see ../README.md). */
#ifndef WIN32_STATE_H
#define WIN32_STATE_H

#include <errno.h>

#define STATE_FILE "win32.state"
#define MAX_FIELDS 6

typedef int BOOL;
typedef unsigned int DWORD;

typedef struct {
    char *text;               /* a comment or blank line, kept as it is; NULL for a record */
    char *field[MAX_FIELDS];  /* a record's fields; field[0] is its kind */
    int count;
} record;

typedef struct {
    record *records;
    int count;
} state;

void state_load(state *s);
int state_save(const state *s);
void state_free(state *s);
void state_add(state *s, int count, const char **fields);
void state_remove(state *s, int index);
void state_set_field(record *r, int index, const char *value);

/* Returns FALSE with errno set to a Win32 error code, as Mono reads it into Err.LastDllError. */
static inline BOOL fail(int code)
{
    errno = code;
    return 0;
}

#endif
