/* Stand-in for Windows path handling inside the kernel32 and wininet stand-ins: backslashes
   become slashes, a drive letter is dropped, and each part of the path that does not exist
   with its own letter case is matched to an existing entry ignoring case, as Windows does. */
#include "winpath.h"
#include <dirent.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

void win_path(const char *in, char *out, size_t n)
{
    char buf[4096];
    size_t len = 0, i;
    struct stat st;

    if (!in) in = "";
    if (((in[0] | 0x20) >= 'a' && (in[0] | 0x20) <= 'z') && in[1] == ':') in += 2;
    for (i = 0; in[i] && len + 1 < sizeof buf; i++) {
        char c = in[i] == '\\' ? '/' : in[i];
        if (c == '/' && len > 0 && buf[len - 1] == '/') continue;
        buf[len++] = c;
    }
    buf[len] = 0;

    /* Walk the parts, matching each one that is missing to an entry of another letter case. */
    out[0] = 0;
    if (n == 0) return;
    {
        char *p = buf, *part;
        size_t olen = 0;
        if (*p == '/') { out[olen++] = '/'; out[olen] = 0; p++; }
        while ((part = strsep(&p, "/")) != NULL) {
            char cand[4096];
            if (*part == 0) continue;
            snprintf(cand, sizeof cand, "%s%s%s", out, (olen && out[olen - 1] != '/') ? "/" : "", part);
            if (stat(cand, &st) != 0 && strcmp(part, ".") && strcmp(part, "..")) {
                DIR *d = opendir(olen ? out : ".");
                struct dirent *e;
                if (d) {
                    while ((e = readdir(d)) != NULL) {
                        if (strcasecmp(e->d_name, part) == 0) {
                            snprintf(cand, sizeof cand, "%s%s%s", out, (olen && out[olen - 1] != '/') ? "/" : "", e->d_name);
                            break;
                        }
                    }
                    closedir(d);
                }
            }
            snprintf(out, n, "%s", cand);
            olen = strlen(out);
        }
    }
}
