/*
 * Stand-in for pfxlibn.dll, the native PFX file library, which is a Windows DLL that can't be
 * had here. It holds only the functions that TORVILIO calls, on a file format of its own: text,
 * one record a line, fields separated by a tab, field 1 the key of INDEX_1. Locks are exclusive
 * flock() locks, so they hold against other handles in this and other processes.
 */
#include <fcntl.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <unistd.h>

#define MAXHANDLES 64
#define MAXFIELDS 32
#define NOT_FOUND 25 /* PclFind: no record matches */
#define EQ 1
#define INDEX_1 1

struct pfxfile {
    int used;
    int fd; /* -1 while not open */
    char path[4096];
    char *fields[MAXFIELDS + 1]; /* the record buffer, fields 1..MAXFIELDS */
};

static struct pfxfile files[MAXHANDLES];

static struct pfxfile *get(int fdh)
{
    return (fdh >= 0 && fdh < MAXHANDLES && files[fdh].used) ? &files[fdh] : NULL;
}

static void clear_fields(struct pfxfile *f)
{
    for (int i = 0; i <= MAXFIELDS; i++) {
        free(f->fields[i]);
        f->fields[i] = NULL;
    }
}

/* copies the first len characters of s without their surrounding spaces */
static char *trimmed(const char *s, size_t len)
{
    while (len > 0 && *s == ' ') {
        s++;
        len--;
    }
    while (len > 0 && s[len - 1] == ' ')
        len--;
    return strndup(s, len);
}

int PclAllocFile(int filno)
{
    (void)filno;
    for (int i = 0; i < MAXHANDLES; i++) {
        if (!files[i].used) {
            memset(&files[i], 0, sizeof files[i]);
            files[i].used = 1;
            files[i].fd = -1;
            return i;
        }
    }
    return -1;
}

int PclOpen(int fdh, const char *name, int index)
{
    struct pfxfile *f = get(fdh);
    (void)index;
    if (!f || f->fd != -1 || strlen(name) >= sizeof f->path)
        return -1;
    strcpy(f->path, name);
    for (char *p = f->path; *p; p++)
        if (*p == '\\')
            *p = '/';
    f->fd = open(f->path, O_RDWR);
    return f->fd == -1 ? 2 : 0;
}

int PclLock(int fdh)
{
    struct pfxfile *f = get(fdh);
    if (!f || f->fd == -1)
        return -1;
    return flock(f->fd, LOCK_EX | LOCK_NB) == 0 ? 0 : 1;
}

int PclUnlock(int fdh)
{
    struct pfxfile *f = get(fdh);
    if (!f || f->fd == -1)
        return -1;
    return flock(f->fd, LOCK_UN) == 0 ? 0 : 1;
}

int PclClear(int fdh)
{
    struct pfxfile *f = get(fdh);
    if (!f)
        return -1;
    clear_fields(f);
    return 0;
}

int PclPutField(int fdh, int eno, const char *data)
{
    struct pfxfile *f = get(fdh);
    if (!f || eno < 1 || eno > MAXFIELDS)
        return -1;
    free(f->fields[eno]);
    f->fields[eno] = strdup(data ? data : "");
    return 0;
}

/* Only EQ on INDEX_1: loads the first record whose field 1 equals the buffer's field 1. */
int PclFind(int fdh, int relop, int kno)
{
    struct pfxfile *f = get(fdh);
    char line[16384];
    char *key;
    FILE *fp;
    int found = 0;

    if (!f || f->fd == -1 || relop != EQ || kno != INDEX_1)
        return -1;
    fp = fopen(f->path, "r");
    if (!fp)
        return -1;
    key = f->fields[1] ? trimmed(f->fields[1], strlen(f->fields[1])) : strdup("");
    while (!found && fgets(line, sizeof line, fp)) {
        char *first = trimmed(line, strcspn(line, "\t\r\n"));
        found = strcmp(first, key) == 0;
        free(first);
        if (found) {
            clear_fields(f);
            /* tabs are split one by one, so an empty field keeps its place */
            char *field = line;
            for (int eno = 1; eno <= MAXFIELDS && field; eno++) {
                char *tab = strchr(field, '\t');
                if (tab)
                    *tab = '\0';
                field[strcspn(field, "\r\n")] = '\0';
                f->fields[eno] = strdup(field);
                field = tab ? tab + 1 : NULL;
            }
        }
    }
    free(key);
    fclose(fp);
    return found ? 0 : NOT_FOUND;
}

/* Copies the field into the caller's buffer, which must have room for it. */
int PclGetField(int fdh, int eno, char *data)
{
    struct pfxfile *f = get(fdh);
    if (!f || eno < 1 || eno > MAXFIELDS)
        return -1;
    strcpy(data, f->fields[eno] ? f->fields[eno] : "");
    return 0;
}

int PclClose(int fdh)
{
    struct pfxfile *f = get(fdh);
    if (!f || f->fd == -1)
        return -1;
    close(f->fd);
    f->fd = -1;
    return 0;
}

int PclFreeFile(int fdh)
{
    struct pfxfile *f = get(fdh);
    if (!f)
        return -1;
    if (f->fd != -1)
        close(f->fd);
    clear_fields(f);
    f->used = 0;
    return 0;
}
