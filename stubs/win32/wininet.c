/* Stand-in for wininet.dll's FTP functions (InternetOpenA, InternetConnectA, InternetCloseHandle,
   FtpSetCurrentDirectoryA, FtpCreateDirectoryA, FtpFindFirstFileA, InternetFindNextFileA,
   FtpGetFileA, FtpPutFileA, FtpRenameFileA, FtpDeleteFileA, InternetGetLastResponseInfoA),
   handed on to libcurl. Handles are small numbers, as the program keeps them in 32-bit integers.
   A server name written host:port picks that port. The server's last reply (e.g. "226 ..."
   after an upload) is kept for InternetGetLastResponseInfoA. */
#define _GNU_SOURCE
#include "winpath.h"
#include <curl/curl.h>
#include <errno.h>
#include <fnmatch.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define MAX_HANDLES 4096
#define ERROR_NO_MORE_FILES 18
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_HANDLE 6
#define ERROR_INTERNET_EXTENDED_ERROR 12003
#define INTERNET_SERVICE_FTP 1
#define INTERNET_FLAG_PASSIVE 0x08000000
#define FTP_TRANSFER_TYPE_ASCII 1
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define FILE_ATTRIBUTE_NORMAL 0x80

typedef struct { unsigned int low, high; } FILETIME;
typedef struct {
    unsigned int dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    unsigned int nFileSizeHigh, nFileSizeLow, dwReserved0, dwReserved1;
    char cFileName[260];
    char cAlternateFileName[14];
} WIN32_FIND_DATAA;

typedef struct { char name[260]; int dir; long long size; time_t mtime; } entry;

enum { H_FREE, H_INTERNET, H_FTP, H_FIND };
typedef struct {
    int kind;
    int parent;
    /* FTP session */
    CURL *curl;
    char host[256], user[128], pass[128], cwd[1024];
    int port, passive;
    /* find */
    entry *items;
    int count, next;
} handle;

static handle handles[MAX_HANDLES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static __thread char last_reply[4096];
static __thread int reply_done = 1;

static int new_handle(int kind)
{
    int i;
    pthread_mutex_lock(&lock);
    for (i = 1; i < MAX_HANDLES; i++)
        if (handles[i].kind == H_FREE) {
            memset(&handles[i], 0, sizeof handles[i]);
            handles[i].kind = kind;
            break;
        }
    pthread_mutex_unlock(&lock);
    return i < MAX_HANDLES ? i : 0;
}

static handle *get(int h, int kind)
{
    if (h <= 0 || h >= MAX_HANDLES || handles[h].kind != kind) {
        errno = ERROR_INVALID_HANDLE;
        return NULL;
    }
    return &handles[h];
}

/* Keeps the server's last whole reply: curl hands on each reply line it reads. */
static int on_debug(CURL *c, curl_infotype type, char *data, size_t size, void *user)
{
    size_t l;
    (void)c; (void)user;
    if (type != CURLINFO_HEADER_IN) return 0;
    if (reply_done) last_reply[0] = 0;
    l = strlen(last_reply);
    if (l + size >= sizeof last_reply) size = sizeof last_reply - 1 - l;
    memcpy(last_reply + l, data, size);
    last_reply[l + size] = 0;
    /* "ddd text" ends a reply, "ddd-text" goes on */
    reply_done = size >= 4 && data[0] >= '0' && data[0] <= '9' && data[3] == ' ';
    return 0;
}

/* Joins dir and name (name may be absolute or hold ".." parts) into a normalised absolute path. */
static void join_path(const char *dir, const char *name, char *out, size_t n)
{
    char buf[2048], *p, *part;
    size_t len;
    if (name && name[0] == '/') snprintf(buf, sizeof buf, "%s", name);
    else snprintf(buf, sizeof buf, "%s/%s", dir, name ? name : "");
    snprintf(out, n, "/");
    for (p = buf; (part = strsep(&p, "/")) != NULL;) {
        if (*part == 0 || strcmp(part, ".") == 0) continue;
        len = strlen(out);
        if (strcmp(part, "..") == 0) {
            char *s = strrchr(out, '/');
            if (s == out) out[1] = 0; else if (s) *s = 0;
            continue;
        }
        snprintf(out + len, n - len, "%s%s", len > 1 ? "/" : "", part);
    }
}

/* The URL of an absolute server path; a trailing slash names a folder. */
static void make_url(handle *s, const char *path, int folder, char *url, size_t n)
{
    size_t len;
    const char *p = path + 1;
    len = snprintf(url, n, "ftp://%s:%d/%%2F", s->host, s->port);
    while (*p && len < n) {
        const char *e = strchr(p, '/');
        size_t pl = e ? (size_t)(e - p) : strlen(p);
        char *part = curl_easy_escape(s->curl, p, (int)pl);
        len += snprintf(url + len, n - len, "%s%s", part, e ? "/" : "");
        curl_free(part);
        p += pl + (e ? 1 : 0);
    }
    if (folder && len < n && url[len - 1] != '/') snprintf(url + len, n - len, "/");
}

static void setup(handle *s, const char *url)
{
    curl_easy_reset(s->curl);
    curl_easy_setopt(s->curl, CURLOPT_URL, url);
    curl_easy_setopt(s->curl, CURLOPT_USERNAME, s->user);
    curl_easy_setopt(s->curl, CURLOPT_PASSWORD, s->pass);
    curl_easy_setopt(s->curl, CURLOPT_VERBOSE, 1L);
    curl_easy_setopt(s->curl, CURLOPT_DEBUGFUNCTION, on_debug);
    curl_easy_setopt(s->curl, CURLOPT_CONNECTTIMEOUT, 30L);
    curl_easy_setopt(s->curl, CURLOPT_FTP_FILEMETHOD, (long)CURLFTPMETHOD_SINGLECWD);
    curl_easy_setopt(s->curl, CURLOPT_NOSIGNAL, 1L);
    if (!s->passive) curl_easy_setopt(s->curl, CURLOPT_FTPPORT, "-");
}

static int finish(CURLcode rc)
{
    if (rc != CURLE_OK) errno = ERROR_INTERNET_EXTENDED_ERROR;
    return rc == CURLE_OK;
}

/* Runs FTP commands (no transfer) on the session. */
static int commands(handle *s, const char *c1, const char *c2)
{
    struct curl_slist *list = NULL;
    char url[2300];
    CURLcode rc;
    make_url(s, "/", 1, url, sizeof url);
    setup(s, url);
    list = curl_slist_append(list, c1);
    if (c2) list = curl_slist_append(list, c2);
    curl_easy_setopt(s->curl, CURLOPT_QUOTE, list);
    curl_easy_setopt(s->curl, CURLOPT_NOBODY, 1L);
    rc = curl_easy_perform(s->curl);
    curl_slist_free_all(list);
    return finish(rc);
}

static void global_init(void)
{
    curl_global_init(CURL_GLOBAL_DEFAULT);
}

int InternetOpenA(const char *agent, int access, const char *proxy, const char *bypass, int flags)
{
    static pthread_once_t once = PTHREAD_ONCE_INIT;
    (void)agent; (void)access; (void)proxy; (void)bypass; (void)flags;
    pthread_once(&once, global_init);
    return new_handle(H_INTERNET);
}

int InternetConnectA(int inet, const char *server, int port, const char *user, const char *pass,
                     int service, int flags, int context)
{
    int h;
    handle *s;
    char url[2300], *colon, *entry = NULL;
    (void)context;
    if (!get(inet, H_INTERNET) || service != INTERNET_SERVICE_FTP || !server || !*server) return 0;
    h = new_handle(H_FTP);
    if (!h) return 0;
    s = &handles[h];
    s->parent = inet;
    snprintf(s->host, sizeof s->host, "%s", server);
    s->port = port ? port : 21;
    colon = strchr(s->host, ':');
    if (colon && strchr(colon + 1, ':') == NULL) {
        *colon = 0;
        s->port = atoi(colon + 1);
    }
    snprintf(s->user, sizeof s->user, "%s", user && *user ? user : "anonymous");
    snprintf(s->pass, sizeof s->pass, "%s", pass ? pass : "");
    s->passive = (flags & INTERNET_FLAG_PASSIVE) != 0;
    s->curl = curl_easy_init();
    snprintf(s->cwd, sizeof s->cwd, "/");
    /* Windows logs in here: so does the stand-in, and starts in the login folder. */
    snprintf(url, sizeof url, "ftp://%s:%d/", s->host, s->port);
    setup(s, url);
    curl_easy_setopt(s->curl, CURLOPT_NOBODY, 1L);
    if (curl_easy_perform(s->curl) != CURLE_OK) {
        curl_easy_cleanup(s->curl);
        s->kind = H_FREE;
        errno = ERROR_INTERNET_EXTENDED_ERROR;
        return 0;
    }
    if (curl_easy_getinfo(s->curl, CURLINFO_FTP_ENTRY_PATH, &entry) == CURLE_OK && entry && entry[0] == '/')
        join_path("/", entry, s->cwd, sizeof s->cwd);
    return h;
}

int InternetCloseHandle(int h)
{
    handle *x;
    if (h <= 0 || h >= MAX_HANDLES || handles[h].kind == H_FREE) {
        errno = ERROR_INVALID_HANDLE;
        return 0;
    }
    x = &handles[h];
    if (x->curl) curl_easy_cleanup(x->curl);
    free(x->items);
    pthread_mutex_lock(&lock);
    x->kind = H_FREE;
    pthread_mutex_unlock(&lock);
    return 1;
}

int FtpSetCurrentDirectoryA(int h, const char *dir)
{
    handle *s = get(h, H_FTP);
    char path[1024], url[2300];
    if (!s || !dir) return 0;
    join_path(s->cwd, dir, path, sizeof path);
    make_url(s, path, 1, url, sizeof url);
    setup(s, url);
    curl_easy_setopt(s->curl, CURLOPT_NOBODY, 1L);
    if (!finish(curl_easy_perform(s->curl))) return 0;
    snprintf(s->cwd, sizeof s->cwd, "%s", path);
    return 1;
}

int FtpCreateDirectoryA(int h, const char *dir)
{
    handle *s = get(h, H_FTP);
    char path[1024], cmd[1100];
    if (!s || !dir) return 0;
    join_path(s->cwd, dir, path, sizeof path);
    snprintf(cmd, sizeof cmd, "MKD %s", path);
    return commands(s, cmd, NULL);
}

int FtpRenameFileA(int h, const char *from, const char *to)
{
    handle *s = get(h, H_FTP);
    char p1[1024], p2[1024], c1[1100], c2[1100];
    if (!s || !from || !to) return 0;
    join_path(s->cwd, from, p1, sizeof p1);
    join_path(s->cwd, to, p2, sizeof p2);
    snprintf(c1, sizeof c1, "RNFR %s", p1);
    snprintf(c2, sizeof c2, "RNTO %s", p2);
    return commands(s, c1, c2);
}

int FtpDeleteFileA(int h, const char *name)
{
    handle *s = get(h, H_FTP);
    char path[1024], cmd[1100];
    if (!s || !name) return 0;
    join_path(s->cwd, name, path, sizeof path);
    snprintf(cmd, sizeof cmd, "DELE %s", path);
    return commands(s, cmd, NULL);
}

int FtpGetFileA(int h, const char *remote, const char *local, int fail_if_exists, int attrs,
                int flags, int context)
{
    handle *s = get(h, H_FTP);
    char path[1024], url[2300], lpath[4096], part[4200];
    FILE *fp;
    struct stat st;
    CURLcode rc;
    (void)attrs; (void)context;
    if (!s || !remote || !local) return 0;
    win_path(local, lpath, sizeof lpath);
    if (fail_if_exists && stat(lpath, &st) == 0) {
        errno = 80;                                 /* ERROR_FILE_EXISTS */
        return 0;
    }
    join_path(s->cwd, remote, path, sizeof path);
    make_url(s, path, 0, url, sizeof url);
    snprintf(part, sizeof part, "%s.part%d", lpath, (int)getpid());
    fp = fopen(part, "wb");
    if (!fp) {
        errno = 3;                                  /* ERROR_PATH_NOT_FOUND */
        return 0;
    }
    setup(s, url);
    curl_easy_setopt(s->curl, CURLOPT_WRITEDATA, fp);
    curl_easy_setopt(s->curl, CURLOPT_TRANSFERTEXT, (long)((flags & 3) == FTP_TRANSFER_TYPE_ASCII));
    rc = curl_easy_perform(s->curl);
    fclose(fp);
    if (rc != CURLE_OK || rename(part, lpath) != 0) {
        unlink(part);
        return finish(rc == CURLE_OK ? CURLE_WRITE_ERROR : rc);
    }
    return 1;
}

int FtpPutFileA(int h, const char *local, const char *remote, int flags, int context)
{
    handle *s = get(h, H_FTP);
    char path[1024], url[2300], lpath[4096];
    FILE *fp;
    struct stat st;
    CURLcode rc;
    (void)context;
    if (!s || !local || !remote) return 0;
    win_path(local, lpath, sizeof lpath);
    fp = fopen(lpath, "rb");
    if (!fp) {
        errno = 2;                                  /* ERROR_FILE_NOT_FOUND */
        return 0;
    }
    fstat(fileno(fp), &st);
    join_path(s->cwd, remote, path, sizeof path);
    make_url(s, path, 0, url, sizeof url);
    setup(s, url);
    curl_easy_setopt(s->curl, CURLOPT_UPLOAD, 1L);
    curl_easy_setopt(s->curl, CURLOPT_READDATA, fp);
    curl_easy_setopt(s->curl, CURLOPT_INFILESIZE_LARGE, (curl_off_t)st.st_size);
    curl_easy_setopt(s->curl, CURLOPT_TRANSFERTEXT, (long)((flags & 3) == FTP_TRANSFER_TYPE_ASCII));
    rc = curl_easy_perform(s->curl);
    fclose(fp);
    return finish(rc);
}

static size_t on_list(char *data, size_t size, size_t n, void *user)
{
    FILE *mem = user;
    return fwrite(data, size, n, mem);
}

/* Reads one line of a Unix "ls -l" listing. */
static int parse_line(const char *line, entry *e)
{
    char perm[16], mon[8], day[8], tm[8];
    int links, off = 0, i;
    char owner[64], group[64];
    long long size;
    static const char *months = "JanFebMarAprMayJunJulAugSepOctNovDec";
    struct tm t;
    time_t now = time(NULL);
    const char *m;

    if (sscanf(line, "%15s %d %63s %63s %lld %7s %7s %7s %n", perm, &links, owner, group, &size,
               mon, day, tm, &off) < 8 || off == 0)
        return 0;
    snprintf(e->name, sizeof e->name, "%s", line + off);
    for (i = (int)strlen(e->name); i > 0 && (e->name[i - 1] == '\r' || e->name[i - 1] == '\n'); i--)
        e->name[i - 1] = 0;
    e->dir = perm[0] == 'd';
    e->size = size;
    memset(&t, 0, sizeof t);
    gmtime_r(&now, &t);
    m = strstr(months, mon);
    t.tm_mon = m ? (int)(m - months) / 3 : 0;
    t.tm_mday = atoi(day);
    if (strchr(tm, ':')) {
        int year = t.tm_year;
        t.tm_hour = atoi(tm);
        t.tm_min = atoi(strchr(tm, ':') + 1);
        t.tm_sec = 0;
        e->mtime = timegm(&t);
        if (e->mtime > now + 86400) { t.tm_year = year - 1; e->mtime = timegm(&t); }
    } else {
        t.tm_year = atoi(tm) - 1900;
        t.tm_hour = t.tm_min = t.tm_sec = 0;
        e->mtime = timegm(&t);
    }
    return e->name[0] != 0 && strcmp(e->name, ".") != 0 && strcmp(e->name, "..") != 0;
}

static void fill(WIN32_FIND_DATAA *d, const entry *e)
{
    unsigned long long ft = ((unsigned long long)e->mtime + 11644473600ULL) * 10000000ULL;
    memset(d, 0, sizeof *d);
    d->dwFileAttributes = e->dir ? FILE_ATTRIBUTE_DIRECTORY : FILE_ATTRIBUTE_NORMAL;
    d->ftLastWriteTime.low = (unsigned int)ft;
    d->ftLastWriteTime.high = (unsigned int)(ft >> 32);
    d->ftCreationTime = d->ftLastAccessTime = d->ftLastWriteTime;
    d->nFileSizeHigh = (unsigned int)(e->size >> 32);
    d->nFileSizeLow = (unsigned int)e->size;
    snprintf(d->cFileName, sizeof d->cFileName, "%s", e->name);
}

int FtpFindFirstFileA(int h, const char *search, WIN32_FIND_DATAA *data, int flags, int context)
{
    handle *s = get(h, H_FTP), *f;
    char path[1024], url[2300], pattern[260], *slash, *buf = NULL, *line, *p;
    size_t blen = 0;
    FILE *mem;
    CURLcode rc;
    int fh;
    (void)flags; (void)context;
    if (!s) return 0;
    /* the folder part of the search names the folder listed, the rest is the pattern */
    join_path(s->cwd, search && *search ? search : "*", path, sizeof path);
    slash = strrchr(path, '/');
    snprintf(pattern, sizeof pattern, "%s", slash + 1);
    if (slash == path) path[1] = 0; else *slash = 0;
    if (strcmp(pattern, "*.*") == 0 || pattern[0] == 0) snprintf(pattern, sizeof pattern, "*");
    make_url(s, path, 1, url, sizeof url);
    mem = open_memstream(&buf, &blen);
    setup(s, url);
    curl_easy_setopt(s->curl, CURLOPT_WRITEFUNCTION, on_list);
    curl_easy_setopt(s->curl, CURLOPT_WRITEDATA, mem);
    rc = curl_easy_perform(s->curl);
    fclose(mem);
    if (rc != CURLE_OK) {
        free(buf);
        return finish(rc);
    }
    fh = new_handle(H_FIND);
    if (!fh) { free(buf); return 0; }
    f = &handles[fh];
    f->parent = h;
    for (p = buf; (line = strsep(&p, "\n")) != NULL;) {
        entry e;
        if (!parse_line(line, &e) || fnmatch(pattern, e.name, FNM_CASEFOLD) != 0) continue;
        f->items = realloc(f->items, (f->count + 1) * sizeof(entry));
        f->items[f->count++] = e;
    }
    free(buf);
    if (f->count == 0) {
        InternetCloseHandle(fh);
        errno = ERROR_NO_MORE_FILES;
        return 0;
    }
    fill(data, &f->items[0]);
    f->next = 1;
    return fh;
}

int InternetFindNextFileA(int h, WIN32_FIND_DATAA *data)
{
    handle *f = get(h, H_FIND);
    if (!f) return 0;
    if (f->next >= f->count) {
        errno = ERROR_NO_MORE_FILES;
        return 0;
    }
    fill(data, &f->items[f->next++]);
    return 1;
}

int InternetGetLastResponseInfoA(unsigned int *error, char *buffer, unsigned int *length)
{
    size_t l = strlen(last_reply);
    if (error) *error = 0;
    if (!length) return 0;
    if (!buffer || *length <= l) {
        *length = (unsigned int)l + 1;
        errno = ERROR_INSUFFICIENT_BUFFER;
        return 0;
    }
    memcpy(buffer, last_reply, l + 1);
    *length = (unsigned int)l;
    return 1;
}
