/*
 * Stand-in for the VISA library (visa32.dll) and for the GPIB bus behind it; not the real library.
 * It holds only the functions the program calls, and simulates two instruments:
 *   GPIB0::22::INSTR  a 3458A meter, answering ID? with HP3458A
 *   GPIB0::23::INSTR  a meter of another model, answering ID? with HP3457A
 * Their input is a 1 V, 1 kHz sine, sampled every APER seconds when TARM SGL arms a burst.
 * Built with: gcc -shared -fPIC -o libvisa32.so visa32.c -lm
 */
#define _GNU_SOURCE
#include <math.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define VI_SUCCESS 0
#define VI_ERROR_INV_OBJECT ((int)0xBFFF000E)
#define VI_ERROR_RSRC_NFOUND ((int)0xBFFF0011)
#define VI_ERROR_TMO ((int)0xBFFF0015)
#define MAX_SESSIONS 64
#define MAX_ATTRS 8
#define MAX_ERRORS 16

typedef struct {
    const char *resource, *id;
    char *reply;                   /* the pending reply, ending in CR LF, or NULL */
    char errors[MAX_ERRORS][80];   /* the error queue that ERRSTR? empties */
    int nerrors;
    double aper;
    int nrdgs;
    double *memory;                /* reading memory */
    int count;
    short stb;
} Instrument;

typedef struct {
    int open;
    Instrument *instr;             /* NULL for a resource manager */
    int attrs[MAX_ATTRS][2];
    int nattrs;
} Session;

static Instrument instruments[] = {
    {"GPIB0::22::INSTR", "HP3458A"},
    {"GPIB0::23::INSTR", "HP3457A"},
};
static Session sessions[MAX_SESSIONS + 1]; /* session 0 is never handed out */

static int new_session(Instrument *instr, int *vi)
{
    for (int i = 1; i <= MAX_SESSIONS; i++)
        if (!sessions[i].open) {
            memset(&sessions[i], 0, sizeof sessions[i]);
            sessions[i].open = 1;
            sessions[i].instr = instr;
            *vi = i;
            return VI_SUCCESS;
        }
    return VI_ERROR_INV_OBJECT;
}

static Session *session(int vi)
{
    return vi > 0 && vi <= MAX_SESSIONS && sessions[vi].open ? &sessions[vi] : NULL;
}

static void set_reply(Instrument *in, char *text)
{
    free(in->reply);
    in->reply = text;
}

static char *printed(const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    char *text = NULL;
    if (vasprintf(&text, fmt, ap) < 0)
        text = NULL;
    va_end(ap);
    return text;
}

static void clear_memory(Instrument *in)
{
    in->count = 0;
    in->stb &= ~128;
}

static void reply_readings(Instrument *in, int first, int count)
{
    size_t size = 3, len = 0;
    char *text = malloc(size);
    for (int i = first - 1; i < first - 1 + count && i < in->count; i++) {
        if (i < 0)
            continue;
        if (len + 32 > size)
            text = realloc(text, size = 2 * size + 32);
        len += sprintf(text + len, "%s%.9g", len ? "," : "", in->memory[i]);
    }
    strcpy(text + len, "\r\n");
    set_reply(in, text);
}

static void command(Instrument *in, char *cmd)
{
    char *arg = cmd + strcspn(cmd, " ");
    if (*arg)
        *arg++ = '\0';
    if (!strcmp(cmd, "ID?")) {
        set_reply(in, printed("%s\r\n", in->id));
    } else if (!strcmp(cmd, "ERRSTR?")) {
        if (in->nerrors == 0) {
            set_reply(in, printed("0,\"NO ERROR\"\r\n"));
        } else {
            set_reply(in, printed("%s\r\n", in->errors[0]));
            memmove(in->errors[0], in->errors[1], --in->nerrors * sizeof in->errors[0]);
        }
    } else if (!strcmp(cmd, "PRESET")) {
        clear_memory(in);
        in->nrdgs = 1;
    } else if (!strcmp(cmd, "MEM")) {
        if (!strcmp(arg, "FIFO"))
            clear_memory(in);
    } else if (!strcmp(cmd, "APER")) {
        in->aper = atof(arg);
    } else if (!strcmp(cmd, "NRDGS")) {
        in->nrdgs = atoi(arg);
    } else if (!strcmp(cmd, "TARM")) {
        if (!strcmp(arg, "SGL")) {
            in->memory = realloc(in->memory, (in->nrdgs > 0 ? in->nrdgs : 1) * sizeof(double));
            for (in->count = 0; in->count < in->nrdgs; in->count++)
                in->memory[in->count] = sin(2 * M_PI * 1000 * in->count * in->aper);
            in->stb |= 128;
        }
    } else if (!strcmp(cmd, "MCOUNT?")) {
        set_reply(in, printed("%d\r\n", in->count));
    } else if (!strcmp(cmd, "RMEM")) {
        int first = 1, count = 1;
        sscanf(arg, "%d ,%d", &first, &count);
        reply_readings(in, first, count);
    } else if (strcmp(cmd, "MFORMAT") && strcmp(cmd, "OFORMAT") && strcmp(cmd, "TRIG") && strcmp(cmd, "END")) {
        if (in->nerrors < MAX_ERRORS)
            snprintf(in->errors[in->nerrors++], sizeof in->errors[0], "1,\"UNDEFINED COMMAND %.40s\"", cmd);
    }
}

int viOpenDefaultRM(int *vi)
{
    return new_session(NULL, vi);
}

int viOpen(int sesn, const char *name, int mode, int timeout, int *vi)
{
    if (!session(sesn))
        return VI_ERROR_INV_OBJECT;
    for (size_t i = 0; i < sizeof instruments / sizeof instruments[0]; i++)
        if (!strcmp(name, instruments[i].resource))
            return new_session(&instruments[i], vi);
    return VI_ERROR_RSRC_NFOUND;
}

int viSetAttribute(int vi, int attr, int value)
{
    Session *s = session(vi);
    if (!s)
        return VI_ERROR_INV_OBJECT;
    int i = 0;
    while (i < s->nattrs && s->attrs[i][0] != attr)
        i++;
    if (i == MAX_ATTRS)
        return VI_ERROR_INV_OBJECT;
    s->attrs[i][0] = attr;
    s->attrs[i][1] = value;
    if (i == s->nattrs)
        s->nattrs++;
    return VI_SUCCESS;
}

/* The format text is the message; the program passes no arguments to format. */
int viPrintf(int vi, const char *fmt, ...)
{
    Session *s = session(vi);
    if (!s || !s->instr)
        return VI_ERROR_INV_OBJECT;
    char *text = strdup(fmt), *rest = text, *cmd;
    while ((cmd = strsep(&rest, ";\n")) != NULL) {
        cmd += strspn(cmd, " \r");
        cmd[strcspn(cmd, "\r")] = '\0';
        if (*cmd)
            command(s->instr, cmd);
    }
    free(text);
    return VI_SUCCESS;
}

/* "%Nt" copies at most N characters of the reply into a char buffer;
   "%,Nlf" parses up to N comma-separated numbers of the reply into a double array. */
int viScanf(int vi, const char *fmt, ...)
{
    Session *s = session(vi);
    if (!s || !s->instr)
        return VI_ERROR_INV_OBJECT;
    Instrument *in = s->instr;
    if (!in->reply)
        return VI_ERROR_TMO;
    va_list ap;
    va_start(ap, fmt);
    int n;
    if (sscanf(fmt, "%%,%dlf", &n) == 1) {
        double *out = va_arg(ap, double *);
        char *p = in->reply, *end;
        for (int i = 0; i < n; i++, p = end + 1) {
            out[i] = strtod(p, &end);
            if (end == p || *end != ',')
                break;
        }
    } else if (sscanf(fmt, "%%%dt", &n) == 1) {
        char *out = va_arg(ap, char *);
        size_t len = strnlen(in->reply, n);
        memcpy(out, in->reply, len);
        out[len] = '\0';
    }
    va_end(ap);
    set_reply(in, NULL);
    return VI_SUCCESS;
}

int viReadSTB(int vi, short *stb)
{
    Session *s = session(vi);
    if (!s || !s->instr)
        return VI_ERROR_INV_OBJECT;
    *stb = s->instr->stb;
    return VI_SUCCESS;
}

int viClose(int vi)
{
    Session *s = session(vi);
    if (!s)
        return VI_ERROR_INV_OBJECT;
    s->open = 0;
    return VI_SUCCESS;
}
