/*
 * Stand-in for the BMP5Simple logger DLL and the datalogger behind it (not the real DLL).
 * Built by the build as BMP5Simple.dll.so, the name .NET on Linux tries for "BMP5Simple.dll".
 * It simulates one logger read from the text file that BMP5_LOGGER_FILE names:
 *   address N            PakBus address
 *   device N             device type code (DirectLogger.DeviceTypes)
 *   table NAME           starts a table (Status, Public, data tables)
 *   fields A,B,C         the table's field names
 *   record 1,2,3         one record, oldest first; the last is the newest
 * Answers: 0 done, 1 more follows, 2 port closed or logger not answering, 3 unknown table or
 * field, 4 file error. Text is handed over at an address below 2^31, because callers hold
 * pointers as Int32.
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>

#define MAXT 16
#define MAXF 32
#define MAXR 32
#define VAL 64
#define CHUNK 48
#define LOW_SIZE 65536

typedef struct {
    char name[VAL];
    int nfields, nrecords;
    char fields[MAXF][VAL];
    char values[MAXR][MAXF][VAL];
} table_t;

static int port_open, address, device, ntables;
static table_t tables[MAXT];
static char *low;                    /* text handed to the caller */
static char pending[LOW_SIZE];       /* long text still being handed over in pieces */
static int pending_kind, pending_table, pending_pos = -1;

static int split(char *text, char out[][VAL], int max)
{
    int n = 0;
    for (char *p = strtok(text, ","); p && n < max; p = strtok(NULL, ","))
        snprintf(out[n++], VAL, "%s", p);
    return n;
}

static int load(void)
{
    const char *path = getenv("BMP5_LOGGER_FILE");
    FILE *f = path ? fopen(path, "r") : NULL;
    char line[4096];
    table_t *t = NULL;
    if (!f)
        return 0;
    ntables = 0;
    address = device = 0;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        char *rest = strchr(line, ' ');
        if (!rest)
            continue;
        *rest++ = 0;
        if (!strcmp(line, "address"))
            address = atoi(rest);
        else if (!strcmp(line, "device"))
            device = atoi(rest);
        else if (!strcmp(line, "table") && ntables < MAXT) {
            t = &tables[ntables++];
            memset(t, 0, sizeof *t);
            snprintf(t->name, VAL, "%s", rest);
        } else if (t && !strcmp(line, "fields"))
            t->nfields = split(rest, t->fields, MAXF);
        else if (t && !strcmp(line, "record") && t->nrecords < MAXR)
            split(rest, t->values[t->nrecords++], MAXF);
    }
    fclose(f);
    return 1;
}

/* Copies text to the low buffer and hands over its address and length. */
static short hand_over(const char *text, int length, int *pointer, short *plength)
{
    if (!low) {
        int flags = MAP_PRIVATE | MAP_ANONYMOUS;
#ifdef MAP_32BIT
        flags |= MAP_32BIT;
#endif
        for (long hint = 0x10000000; hint < 0x7fff0000L && !low; hint += 0x1000000) {
            char *p = mmap((void *)hint, LOW_SIZE, PROT_READ | PROT_WRITE, flags, -1, 0);
            if (p == MAP_FAILED)
                continue;
            if ((unsigned long)p + LOW_SIZE <= 0x7fffffffUL)
                low = p;
            else
                munmap(p, LOW_SIZE);
        }
        if (!low)
            return 4;
    }
    if (length >= LOW_SIZE)
        length = LOW_SIZE - 1;
    memcpy(low, text, length);
    low[length] = 0;
    *pointer = (int)(long)low;
    *plength = (short)length;
    return 0;
}

static int reachable(short pakbus, short type)
{
    return port_open && pakbus == address && type == device;
}

static table_t *find_table(const char *name)
{
    for (int i = 0; i < ntables; i++)
        if (!strcmp(tables[i].name, name))
            return &tables[i];
    return NULL;
}

static char *find_value(const char *table, const char *field)
{
    table_t *t = find_table(table);
    if (!t || t->nrecords == 0)
        return NULL;
    for (int i = 0; i < t->nfields; i++)
        if (!strcmp(t->fields[i], field))
            return t->values[t->nrecords - 1][i];
    return NULL;
}

/* Hands over the next piece of the pending text: 1 while more follows, 0 with the last piece. */
static short next_piece(int *pointer, short *length)
{
    int total = (int)strlen(pending), size = total - pending_pos;
    if (size > CHUNK)
        size = CHUNK;
    short r = hand_over(pending + pending_pos, size, pointer, length);
    pending_pos += size;
    if (r)
        return r;
    if (pending_pos < total)
        return 1;
    pending_pos = -1;
    return 0;
}

/* Starts the text of this call for this table, unless it is still being handed over; true when
 * it starts. */
static int begin(int kind, int number)
{
    if (pending_pos >= 0 && pending_kind == kind && pending_table == number)
        return 0;
    pending_kind = kind;
    pending_table = number;
    pending_pos = 0;
    pending[0] = 0;
    return 1;
}

static void append(const char *text)
{
    strncat(pending, text, sizeof pending - strlen(pending) - 1);
}

static void append_row(char row[][VAL], int n, const char *quote)
{
    for (int i = 0; i < n; i++) {
        if (i)
            append(",");
        append(quote);
        append(row[i]);
        append(quote);
    }
    append("\r\n");
}

short OpenPort(short com_port, int baud_rate)
{
    if (!load())
        return 4;
    port_open = 1;
    return 0;
}

short ClosePort(void)
{
    if (!port_open)
        return 2;
    port_open = 0;
    return 0;
}

short GetValue(short pakbus, short type, short swath, const char *table, const char *field, int *pointer, short *length)
{
    if (!reachable(pakbus, type))
        return 2;
    char *value = find_value(table, field);
    return value ? hand_over(value, strlen(value), pointer, length) : 3;
}

short SetValue(short pakbus, short type, const char *table, const char *field, const char *value)
{
    if (!reachable(pakbus, type))
        return 2;
    char *stored = find_value(table, field);
    if (!stored)
        return 3;
    snprintf(stored, VAL, "%s", value);
    return 0;
}

short GetTableNames(short pakbus, short type, int *pointer, short *length)
{
    char text[MAXT * (VAL + 8)] = "", line[VAL + 16];
    if (!reachable(pakbus, type))
        return 2;
    for (int i = 0; i < ntables; i++) {
        snprintf(line, sizeof line, "%d %s\r\n", i + 1, tables[i].name);
        strcat(text, line);
    }
    return hand_over(text, strlen(text), pointer, length);
}

short GetDataHeader(short pakbus, short type, short number, int *pointer, short *length)
{
    if (!reachable(pakbus, type))
        return 2;
    if (number < 1 || number > ntables)
        return 3;
    if (begin(1, number)) {
        table_t *t = &tables[number - 1];
        char units[MAXF][VAL] = {{0}};
        append("\"TOA5\",\"");
        append(t->name);
        append("\"\r\n");
        append_row(t->fields, t->nfields, "\"");
        append_row(units, t->nfields, "\"");
        append_row(units, t->nfields, "\"");
    }
    return next_piece(pointer, length);
}

short GetCommaData(short pakbus, short type, short number, short option, int *pointer, short *length)
{
    if (!reachable(pakbus, type))
        return 2;
    if (number < 1 || number > ntables)
        return 3;
    if (begin(2, number)) {
        table_t *t = &tables[number - 1];
        for (int r = 0; r < t->nrecords; r++)
            append_row(t->values[r], t->nfields, "");
    }
    return next_piece(pointer, length);
}

short GetAddress(short type, int *pointer, short *length)
{
    char text[32];
    if (!port_open || type != device)
        return 2;
    snprintf(text, sizeof text, "PakBusAddress=%d;", address);
    return hand_over(text, strlen(text), pointer, length);
}

short File_Send(short pakbus, short type, const char *file_name, int *pointer, short *length)
{
    char text[512];
    if (!reachable(pakbus, type))
        return 2;
    FILE *f = fopen(file_name, "rb");
    if (!f)
        return 4;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fclose(f);
    snprintf(text, sizeof text, "Sent %s: %ld bytes, compiled OK", file_name, size);
    return hand_over(text, strlen(text), pointer, length);
}

short GetDLLVersion(int *pointer, short *length)
{
    const char *version = "BMP5Simple stand-in 1.0";
    return hand_over(version, strlen(version), pointer, length);
}
