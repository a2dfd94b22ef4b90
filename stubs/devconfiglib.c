/*
 * Stand-in for devconfiglib.dll and the device behind it (not the real library).
 * Built by the build as devconfiglib.dll.so, the name .NET on Linux tries for "devconfiglib.dll".
 * DEVCONFIG_PORTS_DIR names a folder; each file in it is a serial port with a device on it and
 * holds that device's settings as "id value" lines. Answers use devconfig.returntype: 1 success,
 * -1 cannot open port, -4 session already open, -5 session not open, -6 invalid setting id.
 */
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAXS 128
#define VAL 256

typedef struct {
    int id;
    char value[VAL];
} setting_t;

static int session;
static char device_path[4096];
static setting_t settings[MAXS];     /* as the device holds them */
static setting_t changes[MAXS];      /* set in this session and not yet committed */
static int nsettings, nchanges;
static char *buffer;                 /* the shared buffer that devconfig_get_buffer hands out */

static void set_buffer(const char *text)
{
    free(buffer);
    buffer = strdup(text);
}

static void append(char **text, size_t *size, const char *more)
{
    size_t used = strlen(*text), length = strlen(more);
    if (used + length + 1 > *size) {
        *size = (used + length + 1) * 2;
        *text = realloc(*text, *size);
    }
    memcpy(*text + used, more, length + 1);
}

static int read_device(void)
{
    FILE *f = fopen(device_path, "r");
    char line[VAL + 32];
    if (!f)
        return 0;
    nsettings = 0;
    while (nsettings < MAXS && fgets(line, sizeof line, f)) {
        char *value;
        line[strcspn(line, "\r\n")] = 0;
        int id = (int)strtol(line, &value, 10);
        if (value == line)
            continue;
        settings[nsettings].id = id;
        snprintf(settings[nsettings++].value, VAL, "%s", *value == ' ' ? value + 1 : value);
    }
    fclose(f);
    return 1;
}

static setting_t *find(setting_t *list, int count, int id)
{
    for (int i = 0; i < count; i++)
        if (list[i].id == id)
            return &list[i];
    return NULL;
}

/* The value this session sees: the pending change, else the device's. */
static const char *current(setting_t *s)
{
    setting_t *change = find(changes, nchanges, s->id);
    return change ? change->value : s->value;
}

static const char *folder(void)
{
    const char *dir = getenv("DEVCONFIG_PORTS_DIR");
    return dir ? dir : ".";
}

int devconfig_list_serial_ports(void)
{
    struct dirent **names;
    int n = scandir(folder(), &names, NULL, alphasort);
    char *text = calloc(1, 1);
    size_t size = 1;
    for (int i = 0; i < n; i++) {
        if (names[i]->d_name[0] != '.') {
            append(&text, &size, names[i]->d_name);
            append(&text, &size, "\n");
        }
        free(names[i]);
    }
    if (n >= 0)
        free(names);
    set_buffer(text);
    free(text);
    return n >= 0 ? 1 : -1;
}

int devconfig_open_pakbus(const char *port, int baud_rate, int pakbus_address)
{
    if (session)
        return -4;
    snprintf(device_path, sizeof device_path, "%s/%s", folder(), port);
    if (!read_device())
        return -1;
    nchanges = 0;
    session = 1;
    return 1;
}

int devconfig_open(const char *port, int baud_rate)
{
    return devconfig_open_pakbus(port, baud_rate, 1);
}

char *devconfig_get_buffer(unsigned buff_len)
{
    if (!buffer)
        set_buffer("");
    return buffer;
}

int devconfig_refresh(void)
{
    if (!session)
        return -5;
    return read_device() ? 1 : -3;
}

int devconfig_get_setting(int setting_id, int translate)
{
    if (!session)
        return -5;
    setting_t *s = find(settings, nsettings, setting_id);
    if (!s)
        return -6;
    set_buffer(current(s));
    return 1;
}

int devconfig_set_setting(int setting_id, const char *value, int translate)
{
    if (!session)
        return -5;
    if (!find(settings, nsettings, setting_id))
        return -6;
    setting_t *change = find(changes, nchanges, setting_id);
    if (!change) {
        change = &changes[nchanges++];
        change->id = setting_id;
    }
    snprintf(change->value, VAL, "%s", value);
    return 1;
}

int devconfig_make_summary(void)
{
    if (!session)
        return -5;
    char *text = calloc(1, 1), line[64];
    size_t size = 1;
    append(&text, &size, "<?xml version=\"1.0\"?>\n<settings>\n");
    for (int i = 0; i < nsettings; i++) {
        snprintf(line, sizeof line, "  <setting id=\"%d\">", settings[i].id);
        append(&text, &size, line);
        for (const char *c = current(&settings[i]); *c; c++) {
            char one[2] = {*c, 0};
            append(&text, &size, *c == '&' ? "&amp;" : *c == '<' ? "&lt;" : *c == '>' ? "&gt;" : one);
        }
        append(&text, &size, "</setting>\n");
    }
    append(&text, &size, "</settings>\n");
    set_buffer(text);
    free(text);
    return 1;
}

int devconfig_revert(void)
{
    if (!session)
        return -5;
    nchanges = 0;
    return 1;
}

int devconfig_commit(void)
{
    if (!session)
        return -5;
    FILE *f = fopen(device_path, "w");
    if (!f)
        return -3;
    for (int i = 0; i < nsettings; i++)
        fprintf(f, "%d %s\n", settings[i].id, current(&settings[i]));
    fclose(f);
    nchanges = session = 0;
    return 1;
}

int devconfig_cancel(void)
{
    if (!session)
        return -5;
    nchanges = session = 0;
    return 1;
}
