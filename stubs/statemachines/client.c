/*
 * Stand-in for the client DLLs of the microscope's state machines (SEMClient.dll, AFMClient.dll,
 * ChamberClient.dll, EDXClient.dll): the state machines are a device, not to be had here. Built once a
 * component with -DCOMPONENT=SEM (AFM, Chamber, EDX), see build. It keeps the parameters in a plain text
 * store, read and written on every call: $SM_STORE, else SMStore.txt beside the library. A line a
 * parameter, "Component|Key|Type|Value|Min|Max" (Type BOL, FLT, INT, U32 or STR; Min and Max only for
 * numbers, may be empty), and "Component|@running|1" (or 0) a component. Lines starting with ';' are
 * comments. Status codes are NamedParameter.SMStatusCodes; values travel as NamedParameter encodes them.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define STR_(x) #x
#define STR(x) STR_(x)
#define CAT3(a, b, c) a##b##c
#define FN(c, name) CAT3(fn, c, Ctrl_##name)
#define EXPORT __attribute__((visibility("default")))

enum { VI_SUCCESS, VI_FAIL, VI_INVALID_PARAMETER, VI_STATE_ENGINE_NOT_RUNNING,
       VI_INPUT_PAR_OUT_OF_RANGE = 7 };
enum { T_BOOL, T_DBL, T_LNG, T_STR };

typedef void (*error_callback)(int64_t time_stamp, int error_code, const char *error_string);
static error_callback registered_callback;

#define MAX_LINES 1024
#define LINE_LEN 1024
static char lines[MAX_LINES][LINE_LEN];
static int line_count;
static pthread_mutex_t store_lock = PTHREAD_MUTEX_INITIALIZER;

static void store_path(char *path, size_t size)
{
    const char *env = getenv("SM_STORE");
    Dl_info info;
    if (env && *env) {
        snprintf(path, size, "%s", env);
    } else if (dladdr((void *)store_path, &info) && info.dli_fname) {
        snprintf(path, size, "%s", info.dli_fname);
        char *slash = strrchr(path, '/');
        snprintf(slash ? slash + 1 : path, size - (slash ? (size_t)(slash + 1 - path) : 0), "SMStore.txt");
    } else {
        snprintf(path, size, "SMStore.txt");
    }
}

static void load(void)
{
    char path[4096];
    store_path(path, sizeof path);
    line_count = 0;
    FILE *f = fopen(path, "r");
    if (!f)
        return;
    while (line_count < MAX_LINES && fgets(lines[line_count], LINE_LEN, f)) {
        lines[line_count][strcspn(lines[line_count], "\r\n")] = 0;
        line_count++;
    }
    fclose(f);
}

static void save(void)
{
    char path[4096];
    store_path(path, sizeof path);
    FILE *f = fopen(path, "w");
    if (!f)
        return;
    for (int i = 0; i < line_count; i++)
        fprintf(f, "%s\n", lines[i]);
    fclose(f);
}

/* Splits a copy of a store line into its fields; returns how many. */
static int fields(const char *line, char *copy, char **field, int max)
{
    int n = 0;
    strcpy(copy, line);
    if (copy[0] == ';' || copy[0] == 0)
        return 0;
    for (char *p = copy; n < max; n++) {
        field[n] = p;
        p = strchr(p, '|');
        if (!p) { n++; break; }
        *p++ = 0;
    }
    return n;
}

static int find(const char *key)
{
    char copy[LINE_LEN], *f[6];
    for (int i = 0; i < line_count; i++)
        if (fields(lines[i], copy, f, 6) >= 3 && !strcmp(f[0], STR(COMPONENT)) && !strcmp(f[1], key))
            return i;
    return -1;
}

static int running(void)
{
    char copy[LINE_LEN], *f[6];
    int i = find("@running");
    return i >= 0 && fields(lines[i], copy, f, 6) >= 3 && atoi(f[2]) == 1;
}

static int type_code(const char *type)
{
    if (!strcmp(type, "BOL")) return T_BOOL;
    if (!strcmp(type, "FLT")) return T_DBL;
    if (!strcmp(type, "INT") || !strcmp(type, "U32")) return T_LNG;
    return T_STR;
}

/* Looks a parameter up under the lock: status, and its fields in f. */
static int lookup(const char *name, char *copy, char **f, int *n)
{
    load();
    if (!running())
        return VI_STATE_ENGINE_NOT_RUNNING;
    int i = find(name);
    if (i < 0)
        return VI_INVALID_PARAMETER;
    *n = fields(lines[i], copy, f, 6);
    return VI_SUCCESS;
}

EXPORT int FN(COMPONENT, GetConfigParameterSize)(const char *name, int *par_type, int *size)
{
    char copy[LINE_LEN], *f[6];
    int n, status;
    pthread_mutex_lock(&store_lock);
    status = lookup(name, copy, f, &n);
    if (status == VI_SUCCESS) {
        *par_type = type_code(f[2]);
        *size = *par_type == T_STR ? (int)strlen(f[3]) + 1 : *par_type == T_BOOL ? 1 : *par_type == T_DBL ? 8 : 4;
    }
    pthread_mutex_unlock(&store_lock);
    return status;
}

EXPORT int FN(COMPONENT, GetConfigParameter)(const char *name, int *par_type, unsigned char *buffer, int buffer_length)
{
    char copy[LINE_LEN], *f[6];
    int n, status;
    pthread_mutex_lock(&store_lock);
    status = lookup(name, copy, f, &n);
    if (status == VI_SUCCESS) {
        *par_type = type_code(f[2]);
        if (*par_type == T_BOOL && buffer_length >= 1) {
            buffer[0] = atoi(f[3]) == 1 || !strcasecmp(f[3], "true");
        } else if (*par_type == T_DBL && buffer_length >= 8) {
            double d = strtod(f[3], NULL);
            memcpy(buffer, &d, 8);
        } else if (*par_type == T_LNG && buffer_length >= 4) {
            int32_t v = (int32_t)strtol(f[3], NULL, 10);
            memcpy(buffer, &v, 4);
        } else if (*par_type == T_STR && buffer_length >= 1) {
            snprintf((char *)buffer, buffer_length, "%s", f[3]);
        } else {
            status = VI_FAIL;
        }
    }
    pthread_mutex_unlock(&store_lock);
    return status;
}

struct report { error_callback callback; int code; char text[LINE_LEN]; };

static void *send_report(void *arg)
{
    struct report *r = arg;
    usleep(50000);
    r->callback((int64_t)time(NULL) * 1000, r->code, r->text);
    free(r);
    return NULL;
}

/* Reports through the registered callback from a thread of its own, as the device link would. */
static void report(int code, const char *text)
{
    pthread_t thread;
    struct report *r;
    if (!registered_callback || !(r = malloc(sizeof *r)))
        return;
    r->callback = registered_callback;
    r->code = code;
    snprintf(r->text, sizeof r->text, "%s", text);
    if (pthread_create(&thread, NULL, send_report, r) == 0)
        pthread_detach(thread);
    else
        free(r);
}

EXPORT int FN(COMPONENT, SetConfigParameter)(const char *name, int par_type, const unsigned char *buffer, int buffer_length)
{
    char copy[LINE_LEN], *f[6], value[LINE_LEN], text[LINE_LEN];
    int n, status, i, clamped = 0;
    pthread_mutex_lock(&store_lock);
    status = lookup(name, copy, f, &n);
    if (status == VI_SUCCESS && type_code(f[2]) != par_type)
        status = VI_FAIL;
    if (status == VI_SUCCESS) {
        if (par_type == T_BOOL && buffer_length >= 1) {
            snprintf(value, sizeof value, "%d", buffer[0] == 1);
        } else if ((par_type == T_DBL && buffer_length >= 8) || (par_type == T_LNG && buffer_length >= 4)) {
            double d;
            int32_t v;
            if (par_type == T_DBL) memcpy(&d, buffer, 8); else { memcpy(&v, buffer, 4); d = v; }
            if (n >= 5 && *f[4] && d < strtod(f[4], NULL)) { d = strtod(f[4], NULL); clamped = 1; }
            if (n >= 6 && *f[5] && d > strtod(f[5], NULL)) { d = strtod(f[5], NULL); clamped = 1; }
            if (par_type == T_DBL) snprintf(value, sizeof value, "%.15g", d);
            else snprintf(value, sizeof value, "%d", (int32_t)d);
        } else if (par_type == T_STR) {
            snprintf(value, sizeof value, "%.*s", buffer_length, (const char *)buffer);
            value[strcspn(value, "|\r\n")] = 0;
        } else {
            status = VI_FAIL;
        }
    }
    if (status == VI_SUCCESS) {
        i = find(name);
        snprintf(lines[i], LINE_LEN, "%s|%s|%s|%s%s%s%s%s", f[0], f[1], f[2], value,
                 n >= 5 ? "|" : "", n >= 5 ? f[4] : "", n >= 6 ? "|" : "", n >= 6 ? f[5] : "");
        save();
        if (clamped) {
            status = VI_INPUT_PAR_OUT_OF_RANGE;
            snprintf(text, sizeof text, "%s=%s", name, value);
            report(status, text);
        }
    }
    pthread_mutex_unlock(&store_lock);
    return status;
}

EXPORT int FN(COMPONENT, RegisterErrorCallback)(error_callback callback)
{
    registered_callback = callback;
    return VI_SUCCESS;
}

#ifndef NO_START
EXPORT int FN(COMPONENT, StartStateMachine)(int mode)
{
    pthread_mutex_lock(&store_lock);
    load();
    int i = find("@running");
    if (i < 0 && line_count < MAX_LINES)
        i = line_count++;
    if (i >= 0) {
        snprintf(lines[i], LINE_LEN, "%s|@running|1", STR(COMPONENT));
        save();
    }
    pthread_mutex_unlock(&store_lock);
    (void)mode;
    return VI_SUCCESS;
}
#endif
