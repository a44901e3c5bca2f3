/*
 * Stand-in for Windows' rasapi32.dll and Wininet.dll, which do not exist here.
 * Built into librasapi32.so and libWininet.so so that Mono finds it for the
 * Declares in src/Module1.vb. It dials nothing: the "system phonebook" is a
 * text file in the INI form of rasphone.pbk (each "[Entry name]" line is one
 * entry), named by RAS_PHONEBOOK, else rasphone.pbk in the working directory.
 * Open connections are kept as "id name" lines in "<phonebook>.active".
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_BUFFER_TOO_SMALL 603
#define ERROR_CANNOT_FIND_PHONEBOOK_ENTRY 623
#define ERROR_INVALID_HANDLE 6
#define ERROR_WRITE_FAULT 29
#define MAX_NAME 256
#define MAX_PATH 260
#define MAX_ENTRIES 256

typedef struct {
    int32_t dwSize;
    char szEntryName[MAX_NAME + 1];
    int32_t dwFlags;
    char szPhonebookPath[MAX_PATH + 1];
} RASENTRYNAME;

static const char *phonebook(void)
{
    const char *path = getenv("RAS_PHONEBOOK");
    return path && *path ? path : "rasphone.pbk";
}

static void chomp(char *line)
{
    size_t n = strlen(line);
    while (n > 0 && (line[n - 1] == '\n' || line[n - 1] == '\r' || line[n - 1] == ' '))
        line[--n] = '\0';
}

/* The phonebook's entry names, as read_entries left them. */
static char entries[MAX_ENTRIES][MAX_NAME + 1];

/* Reads the phonebook's entry names into entries; returns how many there are. */
static int read_entries(void)
{
    char line[1024];
    int count = 0;
    FILE *f = fopen(phonebook(), "r");
    if (!f)
        return 0;
    while (fgets(line, sizeof line, f)) {
        chomp(line);
        size_t n = strlen(line);
        if (n < 2 || line[0] != '[' || line[n - 1] != ']')
            continue;
        if (count < MAX_ENTRIES)
            snprintf(entries[count++], MAX_NAME + 1, "%.*s", (int)(n - 2), line + 1);
    }
    fclose(f);
    return count;
}

int32_t RasEnumEntries(const char *reserved, const char *book, void *buffer,
                       int32_t *cb, int32_t *count)
{
    int32_t size = *(int32_t *)buffer;
    int n = read_entries();
    (void)reserved; (void)book;
    *count = n;
    if (*cb < n * size) {
        *cb = n * size;
        return ERROR_BUFFER_TOO_SMALL;
    }
    for (int i = 0; i < n; i++) {
        RASENTRYNAME *e = (RASENTRYNAME *)((char *)buffer + (size_t)i * size);
        e->dwSize = size;
        snprintf(e->szEntryName, sizeof e->szEntryName, "%s", entries[i]);
        e->dwFlags = 0;
        snprintf(e->szPhonebookPath, sizeof e->szPhonebookPath, "%s", phonebook());
    }
    *cb = n * size;
    return 0;
}

/* The open connections: ids[i] is the id of the connection named names[i]. */
static int32_t ids[MAX_ENTRIES];
static char names[MAX_ENTRIES][MAX_NAME + 1];

/* The position of id among the first n open connections, or n when none holds it. */
static int find_id(int32_t id, int n)
{
    int i;
    for (i = 0; i < n && ids[i] != id; i++)
        ;
    return i;
}

static void state_path(char *path, size_t size)
{
    snprintf(path, size, "%s.active", phonebook());
}

static int load_state(void)
{
    char path[MAX_PATH + 16], line[MAX_NAME + 32];
    int n = 0, used;
    FILE *f;
    state_path(path, sizeof path);
    if (!(f = fopen(path, "r")))
        return 0;
    while (n < MAX_ENTRIES && fgets(line, sizeof line, f)) {
        chomp(line);
        if (sscanf(line, "%d %n", &ids[n], &used) == 1) {
            snprintf(names[n], MAX_NAME + 1, "%s", line + used);
            n++;
        }
    }
    fclose(f);
    return n;
}

static int save_state(int n)
{
    char path[MAX_PATH + 16];
    FILE *f;
    state_path(path, sizeof path);
    if (!(f = fopen(path, "w")))
        return 0;
    for (int i = 0; i < n; i++)
        fprintf(f, "%d %s\n", ids[i], names[i]);
    return fclose(f) == 0;
}

int32_t InternetDial(void *hwnd, const char *name, int32_t flags, int32_t *connection,
                     int32_t reserved)
{
    int known = 0, n, id, i;
    int count = read_entries();
    (void)hwnd; (void)flags; (void)reserved;
    for (i = 0; i < count; i++)
        known |= strcmp(entries[i], name) == 0;
    if (!known)
        return ERROR_CANNOT_FIND_PHONEBOOK_ENTRY;
    n = load_state();
    for (i = 0; i < n; i++)
        if (strcmp(names[i], name) == 0) {
            *connection = 0;
            return 0;
        }
    if (n == MAX_ENTRIES)
        return ERROR_BUFFER_TOO_SMALL;
    /* The next free id: the smallest positive one that no open connection holds. */
    for (id = 1; find_id(id, n) < n; id++)
        ;
    ids[n] = id;
    snprintf(names[n], MAX_NAME + 1, "%s", name);
    if (!save_state(n + 1))
        return ERROR_WRITE_FAULT;
    *connection = id;
    return 0;
}

int32_t InternetHangUp(int32_t connection, int32_t reserved)
{
    int n = load_state(), i = find_id(connection, n);
    (void)reserved;
    if (i == n)
        return ERROR_INVALID_HANDLE;
    memmove(&ids[i], &ids[i + 1], (n - i - 1) * sizeof ids[0]);
    memmove(&names[i], &names[i + 1], (n - i - 1) * sizeof names[0]);
    return save_state(n - 1) ? 0 : ERROR_WRITE_FAULT;
}
