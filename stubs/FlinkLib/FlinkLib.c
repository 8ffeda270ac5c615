/* Stand-in for the maker's native FlinkLib.dll and for the handheld terminal it talks to; neither
 * can be had here. Built with gcc -shared -fPIC into libFlinkLib.so, which Mono loads for
 * DllImport("FlinkLib.dll") and Declare ... Lib "FlinkLib.dll". Own code, written from the callers
 * in Calib.MoFlinkLibNet and FlinkLibVB.Api.
 * The terminal is a folder: $FLINK_TERMINAL, else ./terminal. Drive X: is its subfolder X, the
 * display is display.log in it, and the user program of PC RUN mode is a file of requests. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <fnmatch.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

/* The stand-in terminal's identity, as FLKGetSysInfo gives it, and its drives' capacity. */
#define SYS_ID 0x0102
#define SYS_FTPVER 3
#define SYS_CODE {4, 5, 6}
#define SYS_MODEL 7
#define DISK_SIZE (16L * 1024 * 1024)

#define FLK_OK 0
#define FLK_NG -1
#define FLK_PRM -2
#define FUNCTION_UNSUPPORT -6

/* FLK_Request codes (status function) and FLK_CMD_* codes (error command). */
enum { F_SEND = 1, F_RECV = 2, F_ADD = 3, F_DELETE = 5, F_MOVE = 7, F_MAKEDIR = 9, F_DATETIME = 10,
       F_MESSAGE = 13, F_BEEP = 14, F_GETINFO = 15, F_SETINFO = 16, F_DISKINFO = 17 };
enum { C_FSEND = 0x01, C_FRECV = 0x03, C_FADD = 0x04, C_FDEL = 0x06, C_FMOV = 0x07, C_MAKEDIR = 0x08,
       C_DISP = 0x0B, C_BEEP = 0x0C, C_FINFO_GET = 0x0D, C_FINFO_SET = 0x0E,
       C_IDLE = 0x11 };

#pragma pack(push, 1)
typedef struct { int16_t speed, length, parity, stop_bit; } rsprm_t;
typedef struct { int16_t status, function; uint16_t FileName[256];
                 int32_t total_size, total_count, file_size, file_count; } status_t;
typedef struct { uint8_t kind, command, category, detail; int32_t biosStat; } errinfo_t;
typedef struct { uint8_t day, month; int16_t year; uint8_t sec, min, hour; } datetime_t;
typedef struct { uint16_t name[256]; datetime_t time; int32_t size; uint8_t atr; } finfoex_t;
typedef struct { int32_t size, freex; uint8_t status; } dinfo_t;
typedef struct { int16_t id; uint8_t ftpver, code[3], model; } sysinfo_t;
#pragma pack(pop)

typedef struct { char **v; int n; } names;

typedef struct port {
    struct port *next;
    int open, mode, pos, line, running;
    char root[PATH_MAX];
    status_t status;
    errinfo_t err;
    char *pattern;      /* FLKGetFileInfoEx: what FLK_GET_FIRST asked for, */
    names list;         /* the entries it matched, and pos the next to give */
    names prog;         /* PC RUN mode: the terminal's program, and line its next request */
} port;

static port *ports;
static time_t clock_offset;

static void add_name(names *l, const char *s)
{
    l->v = realloc(l->v, (l->n + 1) * sizeof *l->v);
    l->v[l->n++] = strdup(s);
}

static void free_names(names *l)
{
    while (l->n) free(l->v[--l->n]);
    free(l->v);
    l->v = NULL;
}

static void to_utf16(const char *s, uint16_t *out, int n)
{
    int i = 0;
    memset(out, 0, n * 2);
    while (*s && i < n) {
        unsigned c = (unsigned char)*s++, extra = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (extra) c &= 0x3F >> extra;
        while (extra-- && (*s & 0xC0) == 0x80) c = c << 6 | (*s++ & 0x3F);
        if (c >= 0x10000) {
            if (i + 1 >= n) break;
            out[i++] = 0xD800 | (c - 0x10000) >> 10;
            c = 0xDC00 | (c & 0x3FF);
        }
        out[i++] = c;
    }
}

static void from_utf16(const uint16_t *in, int n, char *out)
{
    for (int i = 0; i < n && in[i]; i++) {
        unsigned c = in[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && in[i + 1] >= 0xDC00 && in[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (in[++i] - 0xDC00);
        if (c < 0x80) *out++ = c;
        else {
            int extra = c < 0x800 ? 1 : c < 0x10000 ? 2 : 3;
            *out++ = (uint8_t)(0xFF00 >> (extra + 1) | c >> 6 * extra);
            while (extra--) *out++ = 0x80 | (c >> 6 * extra & 0x3F);
        }
    }
    *out = 0;
}

/* A:\DIR\NAME is <terminal>/A/DIR/NAME. */
static void term_path(port *p, const char *t, char *out)
{
    int n = snprintf(out, PATH_MAX, "%s/", p->root);
    if (t[0] && t[1] == ':') {
        out[n++] = toupper((unsigned char)t[0]);
        out[n++] = '/';
        t += 2;
    }
    for (; *t && n < PATH_MAX - 1; t++)
        if ((*t != '\\' && *t != '/') || out[n - 1] != '/') out[n++] = *t == '\\' ? '/' : *t;
    out[n] = 0;
}

/* Puts path's folder into top and gives its last part. */
static const char *split(const char *path, char *top)
{
    const char *last = strrchr(path, '/');
    if (!last) {
        strcpy(top, ".");
        return path;
    }
    snprintf(top, PATH_MAX, "%.*s", last == path ? 1 : (int)(last - path), path);
    return last + 1;
}

/* The name of entry rel as the caller wrote its folder in pattern. */
static void shown(const char *pattern, const char *rel, char *out)
{
    int n = 0;
    for (int i = 0; pattern[i]; i++)
        if (pattern[i] == '\\' || pattern[i] == '/') n = i + 1;
    snprintf(out, PATH_MAX, "%.*s%s", n, pattern, rel);
    for (char *c = out + n; *c; c++)
        if (*c == '/') *c = n ? pattern[n - 1] : '/';
}

static int byname(const struct dirent **a, const struct dirent **b)
{
    return strcmp((*a)->d_name, (*b)->d_name);
}

/* Adds the entries of top/rel whose names match pat to l, sorted by name, as paths below top:
 * files only where files is set, and those of the folders below too where recursive is. */
static void collect(const char *top, const char *rel, const char *pat, int files, int recursive, names *l)
{
    char dir[PATH_MAX], path[PATH_MAX], sub[PATH_MAX];
    struct dirent **e;
    struct stat st;
    snprintf(dir, sizeof dir, "%s%s%s", top, *rel ? "/" : "", rel);
    int n = scandir(dir, &e, NULL, byname);
    for (int i = 0; i < n; i++) {
        const char *name = e[i]->d_name;
        snprintf(sub, sizeof sub, "%s%s%s", rel, *rel ? "/" : "", name);
        snprintf(path, sizeof path, "%s/%s", dir, name);
        if (strcmp(name, ".") && strcmp(name, "..") && stat(path, &st) == 0) {
            if (fnmatch(pat, name, 0) == 0 && !(files && S_ISDIR(st.st_mode))) add_name(l, sub);
            if (recursive && S_ISDIR(st.st_mode)) collect(top, sub, pat, files, recursive, l);
        }
        free(e[i]);
    }
    if (n >= 0) free(e);
}

static port *find(void *h)
{
    for (port *p = ports; p; p = p->next)
        if (p == h && p->open) return p;
    return NULL;
}

/* Finds the port of a call; one with a function code starts a new status. */
static port *begin(void *h, int function)
{
    port *p = find(h);
    if (p) {
        memset(&p->err, 0, sizeof p->err);
        if (function) {
            memset(&p->status, 0, sizeof p->status);
            p->status.status = 2;
            p->status.function = function;
        }
    }
    return p;
}

static int bad(port *p)
{
    p->status.status = 3;
    return FLK_PRM;
}

/* kind 1 is the PC side, 2 the terminal; e is the errno of the cause. */
static int fail(port *p, int kind, int command, int e)
{
    p->err.kind = kind;
    p->err.command = command;
    p->err.category = e == ENOENT || e == ENOTDIR ? 1
                    : e == EEXIST || e == EACCES || e == EPERM || e == EROFS || e == ENOTEMPTY ? 2
                    : e == ENOSPC ? 3 : 4;
    p->err.detail = e & 0xFF;
    p->err.biosStat = e;
    p->status.status = 3;
    return FLK_NG;
}

static void record(port *p, const char *name, long size, int count)
{
    to_utf16(name, p->status.FileName, 256);
    p->status.file_size = size;
    p->status.file_count = count;
}

static void one(port *p, const char *name, long size)
{
    record(p, name, size, 1);
    p->status.total_size = size;
    p->status.total_count = 1;
}

/* Copies (or appends) file a onto b; a copy takes a's time. 0, else 1 when reading a failed and 2
 * when writing b did, with errno telling why. */
static int copy(const char *a, const char *b, int append)
{
    char buf[65536];
    struct stat st;
    ssize_t n = 0;
    int r = 0, e, in = open(a, O_RDONLY), out;
    if (in < 0) return 1;
    fstat(in, &st);
    out = open(b, O_WRONLY | O_CREAT | (append ? O_APPEND : O_TRUNC), 0666);
    if (out < 0) r = 2;
    while (!r && (n = read(in, buf, sizeof buf)) > 0)
        if (write(out, buf, n) != n) r = 2;
    if (n < 0) r = 1;
    e = errno;
    if (!r && !append) {
        struct timespec t[2] = { st.st_atim, st.st_mtim };
        futimens(out, t);
    }
    close(in);
    if (out >= 0) close(out);
    errno = e;
    return r;
}

/* FLKFileSend (PC files src into terminal folder dst) and FLKFileRecv (the other way). */
static int transfer(port *p, int function, short mode, const char *src, const char *dst, short protect)
{
    int send = function == F_SEND, srckind = send ? 1 : 2, cmd = send ? C_FSEND : C_FRECV, r, rc = FLK_OK;
    char from[PATH_MAX], to[PATH_MAX], top[PATH_MAX], a[PATH_MAX], b[PATH_MAX], name[PATH_MAX];
    struct stat st;
    names l = { 0 };
    if ((mode != 1 && mode != 2) || (protect != 1 && protect != 2) || !src || !dst) return bad(p);
    if (send) {
        snprintf(from, sizeof from, "%s", src);
        term_path(p, dst, to);
    } else {
        term_path(p, src, from);
        snprintf(to, sizeof to, "%s", dst);
    }
    if (stat(to, &st) || !S_ISDIR(st.st_mode)) return fail(p, 3 - srckind, cmd, ENOENT);
    collect(top, "", split(from, top), 1, mode == 2, &l);
    if (!l.n) return fail(p, srckind, cmd, ENOENT);
    for (int i = 0; i < l.n; i++) {
        snprintf(a, sizeof a, "%s/%s", top, l.v[i]);
        if (!stat(a, &st)) p->status.total_size += st.st_size;
    }
    p->status.total_count = l.n;
    for (int i = 0; i < l.n && rc == FLK_OK; i++) {
        snprintf(a, sizeof a, "%s/%s", top, l.v[i]);
        snprintf(b, sizeof b, "%s/%s", to, l.v[i]);
        shown(src, l.v[i], name);
        record(p, name, stat(a, &st) ? 0 : st.st_size, i + 1);
        for (char *c = b + strlen(to) + 1; (c = strchr(c, '/')); *c++ = '/') {
            *c = 0;
            mkdir(b, 0777);
        }
        if (protect == 2 && access(b, F_OK) == 0) rc = fail(p, 3 - srckind, cmd, EEXIST);
        else if ((r = copy(a, b, 0))) rc = fail(p, send ? r : 3 - r, cmd, errno);
    }
    free_names(&l);
    return rc;
}

static int to_time(const datetime_t *d, time_t *t)
{
    struct tm tm = { .tm_sec = d->sec, .tm_min = d->min, .tm_hour = d->hour, .tm_mday = d->day,
                     .tm_mon = d->month - 1, .tm_year = d->year - 1900, .tm_isdst = -1 };
    *t = mktime(&tm);
    return tm.tm_sec == d->sec && tm.tm_min == d->min && tm.tm_hour == d->hour && tm.tm_mday == d->day
        && tm.tm_mon == d->month - 1 && tm.tm_year == d->year - 1900 ? 0 : -1;
}

static void from_time(time_t t, datetime_t *d)
{
    struct tm tm;
    localtime_r(&t, &tm);
    d->day = tm.tm_mday;
    d->month = tm.tm_mon + 1;
    d->year = tm.tm_year + 1900;
    d->sec = tm.tm_sec;
    d->min = tm.tm_min;
    d->hour = tm.tm_hour;
}

static int set_time(const char *path, time_t t)
{
    struct timespec ts[2] = { { t, 0 }, { t, 0 } };
    return utimensat(AT_FDCWD, path, ts, 0);
}

static int display(port *p, const char *line, int cmd)
{
    char a[PATH_MAX];
    FILE *f;
    snprintf(a, sizeof a, "%s/display.log", p->root);
    if (!(f = fopen(a, "a"))) return fail(p, 2, cmd, errno);
    fprintf(f, "%s\n", line);
    fclose(f);
    return FLK_OK;
}

/* Starts the terminal's program from its first line: the file script, or requests.txt. */
static int start(port *p, const char *script)
{
    char a[PATH_MAX], line[3 * PATH_MAX];
    FILE *f;
    snprintf(a, sizeof a, "%s/requests.txt", p->root);
    if (!(f = fopen(script ? script : a, "r"))) return fail(p, script ? 1 : 2, C_IDLE, errno);
    free_names(&p->prog);
    while (fgets(line, sizeof line, f))
        if (line[strspn(line, " \t\r\n")]) add_name(&p->prog, line);
    fclose(f);
    p->line = 0;
    p->running = 1;
    return FLK_OK;
}

void *FLKOpen(const char *device, const void *cString, const uint8_t *rsprm, short mode, void *hwnd, int message)
{
    const char *root = getenv("FLINK_TERMINAL");
    char path[PATH_MAX];
    struct stat st;
    rsprm_t r;
    port *p;
    if (!device || !*device || !rsprm) return NULL;
    memcpy(&r, rsprm, sizeof r);
    if (r.speed < 1 || r.speed > 8 || r.length < 1 || r.length > 2 || r.parity < 1 || r.parity > 3
        || r.stop_bit < 1 || r.stop_bit > 2 || (mode != 1 && mode != 2)
        || !realpath(root && *root ? root : "terminal", path) || stat(path, &st) || !S_ISDIR(st.st_mode))
        return NULL;
    p = calloc(1, sizeof *p);
    p->open = 1;
    p->mode = mode;
    strcpy(p->root, path);
    p->next = ports;
    ports = p;
    return p;
}

int FLKClose(void *h, short endKind)
{
    port *p = find(h);
    unsigned short k = endKind;
    if (!p || (k && (k < 0xDC00 || k > 0xF700 || (k & 0xFF)))) return FLK_PRM;
    p->open = 0;
    return FLK_OK;
}

int FLKFileSend(void *h, short mode, const char *fName, const char *dir, short protect)
{
    port *p = begin(h, F_SEND);
    return p ? transfer(p, F_SEND, mode, fName, dir, protect) : FLK_PRM;
}

int FLKFileRecv(void *h, short mode, const char *fName, const char *dir, short protect)
{
    port *p = begin(h, F_RECV);
    return p ? transfer(p, F_RECV, mode, fName, dir, protect) : FLK_PRM;
}

int FLKFileAdd(void *h, const char *sfName, const char *rfName)
{
    port *p = begin(h, F_ADD);
    char b[PATH_MAX];
    struct stat st;
    int r;
    if (!p) return FLK_PRM;
    if (!sfName || !rfName) return bad(p);
    term_path(p, rfName, b);
    if (stat(sfName, &st)) return fail(p, 1, C_FADD, errno);
    if (access(b, F_OK)) return fail(p, 2, C_FADD, errno);
    one(p, sfName, st.st_size);
    return (r = copy(sfName, b, 1)) ? fail(p, r, C_FADD, errno) : FLK_OK;
}

int FLKReadStatus(void *h, uint8_t *flkstatus)
{
    port *p = find(h);
    if (!p || !flkstatus) return FLK_PRM;
    memcpy(flkstatus, &p->status, sizeof p->status);
    return FLK_OK;
}

int FLKReadErrStat(void *h, uint8_t *errinfo)
{
    port *p = find(h);
    if (!p || !errinfo) return FLK_PRM;
    memcpy(errinfo, &p->err, sizeof p->err);
    return FLK_OK;
}

int FLKIdle(void *h, const char *script)
{
    port *p = begin(h, 0);
    if (!p) return FLK_PRM;
    return p->mode == 2 ? start(p, script) : FUNCTION_UNSUPPORT;
}

/* Serves the next request of the terminal's program: SEND <terminal path> <PC folder>,
 * RECV <PC path> <terminal folder> or END. */
int FLKCmdRecv(void *h, short *endKind, const char *script)
{
    port *p = begin(h, 0);
    char cmd[16] = "END", a[PATH_MAX], b[PATH_MAX];
    int rc = FLK_OK, n = 0;
    if (!p || !endKind) return FLK_PRM;
    if (p->mode != 2) return FUNCTION_UNSUPPORT;
    if ((script || !p->running) && (rc = start(p, script))) return rc;
    if (p->line < p->prog.n) n = sscanf(p->prog.v[p->line++], "%15s %4095s %4095s", cmd, a, b);
    if (n == 3 && !strcmp(cmd, "SEND")) rc = transfer(begin(p, F_RECV), F_RECV, 1, a, b, 1);
    else if (n == 3 && !strcmp(cmd, "RECV")) rc = transfer(begin(p, F_SEND), F_SEND, 1, a, b, 1);
    else if (strcmp(cmd, "END")) rc = fail(p, 2, C_IDLE, EINVAL);
    p->running = strcmp(cmd, "END") && p->line < p->prog.n;
    *endKind = p->running ? 2 : 1;
    return rc;
}

int FLKFileDelete(void *h, const char *fName)
{
    port *p = begin(h, F_DELETE);
    char a[PATH_MAX];
    struct stat st;
    if (!p) return FLK_PRM;
    if (!fName) return bad(p);
    term_path(p, fName, a);
    one(p, fName, stat(a, &st) ? 0 : st.st_size);
    return remove(a) ? fail(p, 2, C_FDEL, errno) : FLK_OK;
}

int FLKFileMove(void *h, const char *sfName, const char *dfName)
{
    port *p = begin(h, F_MOVE);
    char a[PATH_MAX], b[PATH_MAX];
    struct stat st;
    if (!p) return FLK_PRM;
    if (!sfName || !dfName) return bad(p);
    term_path(p, sfName, a);
    term_path(p, dfName, b);
    one(p, sfName, stat(a, &st) ? 0 : st.st_size);
    if (access(b, F_OK) == 0) return fail(p, 2, C_FMOV, EEXIST);
    return rename(a, b) ? fail(p, 2, C_FMOV, errno) : FLK_OK;
}

int FLKMakeDir(void *h, const char *mDir, const uint8_t *datetime, uint8_t atr)
{
    port *p = begin(h, F_MAKEDIR);
    char a[PATH_MAX];
    datetime_t d;
    time_t t;
    if (!p) return FLK_PRM;
    if (!mDir || !datetime) return bad(p);
    memcpy(&d, datetime, sizeof d);
    if (to_time(&d, &t)) return bad(p);
    term_path(p, mDir, a);
    one(p, mDir, 0);
    if (mkdir(a, 0777) || set_time(a, t) || ((atr & 1) && chmod(a, 0555))) return fail(p, 2, C_MAKEDIR, errno);
    return FLK_OK;
}

int FLKGetFileInfoEx(void *h, short mode, const char *fName, uint8_t *finfoex)
{
    port *p = begin(h, F_GETINFO);
    char a[PATH_MAX], top[PATH_MAX], name[PATH_MAX];
    finfoex_t f = { { 0 } };
    struct stat st;
    if (!p) return FLK_PRM;
    if ((mode != 1 && mode != 2) || (mode == 1 && !fName) || !finfoex) return bad(p);
    if (mode == 1) {
        free_names(&p->list);
        free(p->pattern);
        p->pattern = strdup(fName);
        p->pos = 0;
        term_path(p, fName, a);
        collect(top, "", split(a, top), 0, 0, &p->list);
    }
    if (p->pos >= p->list.n) return fail(p, 2, C_FINFO_GET, ENOENT);
    shown(p->pattern, p->list.v[p->pos++], name);
    term_path(p, name, a);
    if (stat(a, &st)) return fail(p, 2, C_FINFO_GET, errno);
    to_utf16(name, f.name, 256);
    from_time(st.st_mtime, &f.time);
    f.size = S_ISDIR(st.st_mode) ? 0 : st.st_size;
    f.atr = (S_ISDIR(st.st_mode) ? 0x10 : 0) | (st.st_mode & S_IWUSR ? 0 : 1);
    memcpy(finfoex, &f, sizeof f);
    one(p, name, f.size);
    return FLK_OK;
}

int FLKSetFileInfoEx(void *h, const uint8_t *finfoex)
{
    port *p = begin(h, F_SETINFO);
    char name[4 * 256 + 1], a[PATH_MAX];
    finfoex_t f;
    struct stat st;
    time_t t;
    if (!p) return FLK_PRM;
    if (!finfoex) return bad(p);
    memcpy(&f, finfoex, sizeof f);
    from_utf16(f.name, 256, name);
    if (to_time(&f.time, &t)) return bad(p);
    term_path(p, name, a);
    if (stat(a, &st)) return fail(p, 2, C_FINFO_SET, errno);
    one(p, name, st.st_size);
    if (set_time(a, t) || chmod(a, (f.atr & 1 ? st.st_mode & ~0222 : st.st_mode | S_IWUSR) & 07777))
        return fail(p, 2, C_FINFO_SET, errno);
    return FLK_OK;
}

int FLKDateTime(void *h, short mode, uint8_t *datetime)
{
    port *p = begin(h, F_DATETIME);
    datetime_t d;
    time_t t;
    if (!p) return FLK_PRM;
    if ((mode != 1 && mode != 2) || !datetime) return bad(p);
    if (mode == 1) {
        from_time(time(NULL) + clock_offset, &d);
        memcpy(datetime, &d, sizeof d);
        return FLK_OK;
    }
    memcpy(&d, datetime, sizeof d);
    if (to_time(&d, &t)) return bad(p);
    clock_offset = t - time(NULL);
    return FLK_OK;
}

int FLKGetDiskInfo(void *h, uint8_t drive, uint8_t *dinfo)
{
    port *p = begin(h, F_DISKINFO);
    dinfo_t d = { 0, 0, 2 };
    char dir[PATH_MAX], a[PATH_MAX];
    struct stat st;
    names l = { 0 };
    long used = 0;
    if (!p) return FLK_PRM;
    if (!isalpha(drive) || !dinfo) return bad(p);
    snprintf(dir, sizeof dir, "%s/%c", p->root, toupper(drive));
    if (!stat(dir, &st) && S_ISDIR(st.st_mode)) {
        collect(dir, "", "*", 1, 1, &l);
        for (int i = 0; i < l.n; i++) {
            snprintf(a, sizeof a, "%s/%s", dir, l.v[i]);
            if (!stat(a, &st)) used += st.st_size;
        }
        free_names(&l);
        d.size = DISK_SIZE;
        d.freex = used < DISK_SIZE ? DISK_SIZE - used : 0;
        d.status = 0;
    }
    memcpy(dinfo, &d, sizeof d);
    return FLK_OK;
}

int FLKGetSysInfo(void *h, uint8_t *sysinfo)
{
    port *p = begin(h, 0);
    sysinfo_t s = { SYS_ID, SYS_FTPVER, SYS_CODE, SYS_MODEL };
    if (!p || !sysinfo) return FLK_PRM;
    memcpy(sysinfo, &s, sizeof s);
    return FLK_OK;
}

int FLKMsgSend(void *h, const char *msg)
{
    port *p = begin(h, F_MESSAGE);
    if (!p) return FLK_PRM;
    return msg ? display(p, msg, C_DISP) : bad(p);
}

int FLKBeep(void *h)
{
    port *p = begin(h, F_BEEP);
    return p ? display(p, "BEEP", C_BEEP) : FLK_PRM;
}
