/* Stand-in for the parts of Windows the program calls, not Windows: reads and writes win32.state,
 * the records that stand for what Windows keeps (accounts, devices, file owners and DACLs). A
 * missing file is an empty state. */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "win32.h"

static void add_line(state *s, char *line)
{
    record *r;
    s->records = realloc(s->records, (s->count + 1) * sizeof(record));
    r = &s->records[s->count++];
    memset(r, 0, sizeof(*r));
    if (line[0] == '\0' || line[0] == '#') {
        r->text = strdup(line);
        return;
    }
    for (char *f = line; f && r->count < MAX_FIELDS; ) {
        char *tab = strchr(f, '\t');
        if (tab)
            *tab = '\0';
        r->field[r->count++] = strdup(f);
        f = tab ? tab + 1 : NULL;
    }
}

void state_load(state *s)
{
    char *line = NULL;
    size_t size = 0;
    ssize_t len;
    FILE *file = fopen(STATE_FILE, "r");
    s->records = NULL;
    s->count = 0;
    if (!file)
        return;
    while ((len = getline(&line, &size, file)) >= 0) {
        while (len > 0 && (line[len - 1] == '\n' || line[len - 1] == '\r'))
            line[--len] = '\0';
        add_line(s, line);
    }
    free(line);
    fclose(file);
}

int state_save(const state *s)
{
    FILE *file = fopen(STATE_FILE, "w");
    if (!file)
        return 0;
    for (int i = 0; i < s->count; i++) {
        const record *r = &s->records[i];
        if (r->text) {
            fprintf(file, "%s\n", r->text);
            continue;
        }
        for (int f = 0; f < r->count; f++)
            fprintf(file, f ? "\t%s" : "%s", r->field[f]);
        fputc('\n', file);
    }
    return fclose(file) == 0;
}

static void record_free(record *r)
{
    free(r->text);
    for (int f = 0; f < r->count; f++)
        free(r->field[f]);
}

void state_free(state *s)
{
    for (int i = 0; i < s->count; i++)
        record_free(&s->records[i]);
    free(s->records);
    s->records = NULL;
    s->count = 0;
}

void state_add(state *s, int count, const char **fields)
{
    record *r;
    s->records = realloc(s->records, (s->count + 1) * sizeof(record));
    r = &s->records[s->count++];
    memset(r, 0, sizeof(*r));
    for (r->count = 0; r->count < count; r->count++)
        r->field[r->count] = strdup(fields[r->count]);
}

void state_remove(state *s, int index)
{
    record_free(&s->records[index]);
    memmove(&s->records[index], &s->records[index + 1], (s->count - index - 1) * sizeof(record));
    s->count--;
}

void state_set_field(record *r, int index, const char *value)
{
    free(r->field[index]);
    r->field[index] = strdup(value);
}
