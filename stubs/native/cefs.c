/* cefs: stands in for the Windows CE file-system path rules, as an LD_PRELOAD library for Mono.
 * The unit folder is $CE_ROOT (absolute; the cwd at load time when unset). Every libc call that takes
 * a path gets it mapped first:
 *  1. '\' is a path separator.
 *  2. A CE root path resolves inside CE_ROOT: one that begins with '\'; a relative one that holds a '\'
 *     (CE has no current folder: NANDFlash\ac\x is from the root), also when Mono has already put the
 *     cwd in front of it (/cwd/NANDFlash\ac\x) or a folder in front of a '\' path (/dir/\Server\x.exe);
 *     and an absolute one whose first name is not in the real / but names an entry of CE_ROOT
 *     (/NANDFlash/ac/x, as MONO_IOMAP makes of \NANDFlash\ac\x).
 *  3. Inside CE_ROOT (by a CE path, a relative path from a cwd in it, or a Unix path into it) each name
 *     matches an existing entry whatever its case (an exact match first; a name that matches nothing,
 *     as for a new file, keeps its spelling).
 * Other paths pass through untouched; those without '\' outside CE_ROOT cost no allocation, copy or
 * system call (the names in / are read once). */
#define _GNU_SOURCE
#include <dirent.h>
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/inotify.h>
#include <sys/stat.h>
#include <sys/statfs.h>
#include <sys/statvfs.h>
#include <sys/time.h>
#include <unistd.h>
#include <utime.h>

static char root[PATH_MAX], tops[8192]; /* CE_ROOT (real path) and the names in / ("\0a\0b\0") */
static size_t rootlen, topslen;
static volatile int cwd_in_root;
static pthread_once_t once = PTHREAD_ONCE_INIT;
static int (*r_lstat)(const char *, struct stat *);
static DIR *(*r_opendir)(const char *);

static int under(const char *p) { return !strncmp(p, root, rootlen) && (p[rootlen] == '/' || !p[rootlen]); }

static void init(void)
{
    char cwd[PATH_MAX], *(*r_realpath)(const char *, char *) = dlsym(RTLD_NEXT, "realpath");
    const char *r = getenv("CE_ROOT");
    struct dirent *e;
    DIR *d;
    r_lstat = dlsym(RTLD_NEXT, "lstat");
    r_opendir = dlsym(RTLD_NEXT, "opendir");
    if (!getcwd(cwd, sizeof cwd)) cwd[0] = 0;
    if (!r || !*r) r = cwd;
    if (!r_realpath(r, root)) snprintf(root, sizeof root, "%s", r);
    rootlen = strlen(root) == 1 ? 0 : strlen(root); /* CE_ROOT=/ : the names in / */
    cwd_in_root = *cwd && under(cwd);
    topslen = 1;
    if ((d = r_opendir("/"))) {
        while ((e = readdir(d)) && topslen + strlen(e->d_name) + 2 < sizeof tops) {
            strcpy(tops + topslen, e->d_name);
            topslen += strlen(e->d_name) + 1;
        }
        closedir(d);
    }
}

/* The first name of absolute p is a real entry of / (or p is "/" itself). */
static int real_top(const char *p)
{
    size_t k = strcspn(p + 1, "/"), i;
    char t[NAME_MAX + 2];
    struct stat st;
    if (!k) return 1;
    for (i = 1; i + k < topslen; i += strlen(tops + i) + 1)
        if (!strncmp(tops + i, p + 1, k) && !tops[i + k]) return 1;
    if (k > NAME_MAX) return 1;
    memcpy(t, p, k + 1); t[k + 1] = 0;
    return !r_lstat(t, &st); /* not in / at load time: ask */
}

/* Writes root + tail into b, each name matched to an existing entry whatever its case. */
static const char *fold(const char *tail, char *b)
{
    size_t n = rootlen, k, len = strlen(tail);
    const char *c = tail, *e;
    int pass, miss = 0;
    struct dirent *de;
    struct stat st;
    DIR *d;
    if (n + len + 2 >= PATH_MAX) return strcpy(b, tail); /* too long: fails as it is */
    memcpy(b, root, n);
    for (pass = 0; pass < 2; pass++) { /* 0: the path as spelt, 1: name by name */
        for (n = rootlen, c = tail; *c; c = e) {
            while (*c == '/') c++;
            if (!*c) break;
            e = strchrnul(c, '/'); k = e - c;
            b[n++] = '/'; memcpy(b + n, c, k); b[n + k] = 0;
            if (pass && !miss && r_lstat(b, &st) && !(c[0] == '.' && (k == 1 || (k == 2 && c[1] == '.')))) {
                b[n - 1] = 0; d = r_opendir(n > 1 ? b : "/"); b[n - 1] = '/';
                for (miss = 1; d && (de = readdir(d));)
                    if (strlen(de->d_name) == k && !strncasecmp(de->d_name, c, k)) { memcpy(b + n, de->d_name, k); miss = 0; break; }
                if (d) closedir(d);
            }
            n += k;
        }
        if (!n || (len && tail[len - 1] == '/')) b[n++] = '/';
        b[n] = 0;
        if (!pass && !r_lstat(b, &st)) break;
    }
    return b;
}

/* Returns p when it needs nothing, else the path to use, written into b (PATH_MAX bytes). */
static const char *map(const char *p, char *b)
{
    char t[PATH_MAX], c[PATH_MAX];
    const char *bs, *s;
    size_t n, i;
    struct dirent *de;
    DIR *d;
    if (!p || !*p) return p;
    pthread_once(&once, init);
    bs = strchr(p, '\\');
    if (!bs && (p[0] == '/' ? !under(p) && real_top(p) : !cwd_in_root)) return p;
    if ((n = strlen(p)) >= PATH_MAX) return p;
    for (i = 0; i <= n; i++) t[i] = p[i] == '\\' ? '/' : p[i];
    if (p[0] == '\\' || (p[0] != '/' && bs)) return fold(t, b);
    if (bs) { /* absolute, with a '\' after a folder Mono put in front */
        for (s = bs; s[-1] != '/'; s--) ;
        if (s == bs) return fold(t + (s - p), b);
        if (getcwd(c, sizeof c) && strlen(c) == (size_t)(s - p - 1) && !strncmp(p, c, s - p - 1)) return fold(t + (s - p), b);
    } else if (p[0] != '/') { /* relative, from a cwd inside CE_ROOT */
        if (!getcwd(c, sizeof c) || snprintf(t, sizeof t, "%s/%s", c, p) >= (int)sizeof t) return p;
    }
    if (under(t)) { /* from a cwd below the root (a WorkingDirectory), Mono makes NANDFlash\ac\x cwd/NANDFlash/ac/x:
        * CE has no current folder, so when its first name is not in the cwd but is in the root, it is from the root */
        if (getcwd(c, sizeof c) && (n = strlen(c)) > rootlen && under(c) && !strncmp(t, c, n) && t[n] == '/') {
            struct stat st;
            size_t k = rootlen + 1 + strcspn(t + n + 1, "/");
            char sv;
            snprintf(c, sizeof c, "%.*s", (int)(n + k - rootlen), t);
            if (r_lstat(c, &st) && (fold(t + n, b), sv = b[k], b[k] = 0, !r_lstat(b, &st))) return b[k] = sv, b;
        }
        return fold(t + rootlen, b);
    }
    if (!real_top(t) && (d = r_opendir(rootlen ? root : "/"))) {
        n = strcspn(t + 1, "/");
        while ((de = readdir(d)) && (strlen(de->d_name) != n || strncasecmp(de->d_name, t + 1, n))) ;
        closedir(d);
        if (de) return fold(t, b);
    }
    return bs ? strcpy(b, t) : p;
}

static const char *mapat(int fd, const char *p, char *b) { return fd == AT_FDCWD || (p && (*p == '/' || *p == '\\')) ? map(p, b) : p; }

/* The hooks: each maps its path argument(s) and calls the next definition (libc's). */
#define REAL(name, type) static __typeof__(type) f; if (!f) f = (__typeof__(type))dlsym(RTLD_NEXT, #name)
#define H1(ret, name, params, args) ret name params { char m[PATH_MAX]; REAL(name, ret (*) params); p = map(p, m); return f args; }
#define H2(ret, name, params, args) ret name params { char m[PATH_MAX], n[PATH_MAX]; REAL(name, ret (*) params); p = map(p, m); q = map(q, n); return f args; }
#define HAT(ret, name, params, args) ret name params { char m[PATH_MAX]; REAL(name, ret (*) params); p = mapat(fd, p, m); return f args; }
#define HOPEN(name, params, args) int name params { char m[PATH_MAX]; mode_t mo = 0; va_list ap; REAL(name, int (*) params); \
    if ((fl & O_CREAT) || (fl & O_TMPFILE) == O_TMPFILE) { va_start(ap, fl); mo = va_arg(ap, int); va_end(ap); } return f args; }

HOPEN(open, (const char *p, int fl, ...), (map(p, m), fl, mo))
HOPEN(open64, (const char *p, int fl, ...), (map(p, m), fl, mo))
HOPEN(openat, (int fd, const char *p, int fl, ...), (fd, mapat(fd, p, m), fl, mo))
HOPEN(openat64, (int fd, const char *p, int fl, ...), (fd, mapat(fd, p, m), fl, mo))
H1(int, __open_2, (const char *p, int fl), (p, fl))
H1(int, __open64_2, (const char *p, int fl), (p, fl))
H1(int, creat, (const char *p, mode_t mo), (p, mo))
H1(int, creat64, (const char *p, mode_t mo), (p, mo))
H1(FILE *, fopen, (const char *p, const char *mo), (p, mo))
H1(FILE *, fopen64, (const char *p, const char *mo), (p, mo))
H1(FILE *, freopen, (const char *p, const char *mo, FILE *s), (p, mo, s))
H1(FILE *, freopen64, (const char *p, const char *mo, FILE *s), (p, mo, s))
H1(int, stat, (const char *p, struct stat *s), (p, s))
H1(int, lstat, (const char *p, struct stat *s), (p, s))
H1(int, stat64, (const char *p, struct stat64 *s), (p, s))
H1(int, lstat64, (const char *p, struct stat64 *s), (p, s))
H1(int, __xstat, (int v, const char *p, struct stat *s), (v, p, s))
H1(int, __lxstat, (int v, const char *p, struct stat *s), (v, p, s))
H1(int, __xstat64, (int v, const char *p, struct stat64 *s), (v, p, s))
H1(int, __lxstat64, (int v, const char *p, struct stat64 *s), (v, p, s))
HAT(int, fstatat, (int fd, const char *p, struct stat *s, int fl), (fd, p, s, fl))
HAT(int, fstatat64, (int fd, const char *p, struct stat64 *s, int fl), (fd, p, s, fl))
HAT(int, __fxstatat, (int v, int fd, const char *p, struct stat *s, int fl), (v, fd, p, s, fl))
HAT(int, statx, (int fd, const char *p, int fl, unsigned mask, struct statx *s), (fd, p, fl, mask, s))
H1(int, statfs, (const char *p, struct statfs *s), (p, s))
H1(int, statfs64, (const char *p, struct statfs64 *s), (p, s))
H1(int, statvfs, (const char *p, struct statvfs *s), (p, s))
H1(int, access, (const char *p, int mo), (p, mo))
H1(int, euidaccess, (const char *p, int mo), (p, mo))
HAT(int, faccessat, (int fd, const char *p, int mo, int fl), (fd, p, mo, fl))
H1(DIR *, opendir, (const char *p), (p))
HAT(int, mkdirat, (int fd, const char *p, mode_t mo), (fd, p, mo))
H1(int, rmdir, (const char *p), (p))
H1(int, unlink, (const char *p), (p))
HAT(int, unlinkat, (int fd, const char *p, int fl), (fd, p, fl))
H1(int, remove, (const char *p), (p))
H2(int, rename, (const char *p, const char *q), (p, q))
H2(int, link, (const char *p, const char *q), (p, q))
H2(int, symlink, (const char *p, const char *q), (p, q))
H1(ssize_t, readlink, (const char *p, char *buf, size_t sz), (p, buf, sz))
H1(char *, realpath, (const char *p, char *r), (p, r))
H1(int, chmod, (const char *p, mode_t mo), (p, mo))
H1(int, chown, (const char *p, uid_t u, gid_t g), (p, u, g))
H1(int, lchown, (const char *p, uid_t u, gid_t g), (p, u, g))
H1(int, utime, (const char *p, const struct utimbuf *t), (p, t))
H1(int, utimes, (const char *p, const struct timeval t[2]), (p, t))
H1(int, lutimes, (const char *p, const struct timeval t[2]), (p, t))
HAT(int, futimesat, (int fd, const char *p, const struct timeval t[2]), (fd, p, t))
HAT(int, utimensat, (int fd, const char *p, const struct timespec t[2], int fl), (fd, p, t, fl))
H1(int, truncate, (const char *p, off_t l), (p, l))
H1(int, truncate64, (const char *p, off64_t l), (p, l))
H1(int, mkfifo, (const char *p, mode_t mo), (p, mo))
H1(int, inotify_add_watch, (int fd, const char *p, uint32_t mask), (fd, p, mask))
H1(int, execve, (const char *p, char *const *av, char *const *ev), (p, av, ev))
H1(int, execv, (const char *p, char *const *av), (p, av))

int renameat(int fd, const char *p, int fd2, const char *q)
{
    char m[PATH_MAX], n[PATH_MAX];
    REAL(renameat, int (*)(int, const char *, int, const char *));
    return f(fd, mapat(fd, p, m), fd2, mapat(fd2, q, n));
}

int chdir(const char *p)
{
    char m[PATH_MAX], c[PATH_MAX];
    int r;
    REAL(chdir, int (*)(const char *));
    if (!(r = f(map(p, m))) && getcwd(c, sizeof c)) cwd_in_root = under(c);
    return r;
}

int mkdir(const char *p, mode_t mo) /* Mono makes the missing folders of a path at its '/' only: here at '\' */
{
    char m[PATH_MAX], *s;
    const char *q;
    size_t n;
    REAL(mkdir, int (*)(const char *, mode_t));
    if (!f(q = map(p, m), mo)) return 0;
    if (errno != ENOENT || q != m || !strchr(p, '\\')) return -1;
    for (n = strlen(m); n > 1 && m[n - 1] == '/';) m[--n] = 0;
    for (s = m + 1; (s = strchr(s, '/')); *s++ = '/') { *s = 0; f(m, mo); }
    return f(m, mo);
}

int execvp(const char *p, char *const *av) /* a bare name is looked up in PATH */
{
    char m[PATH_MAX];
    REAL(execvp, int (*)(const char *, char *const *));
    return f(strpbrk(p, "/\\") ? map(p, m) : p, av);
}
