/* Stand-in for Windows path handling inside the kernel32 and wininet stand-ins: turns a Windows
   path as the program passes it (backslashes, drive letter, any letter case) into the path of
   the file on this machine. */
#ifndef WINPATH_H
#define WINPATH_H
#include <stddef.h>

/* Writes the local path for the Windows path in to out (size n). */
void win_path(const char *in, char *out, size_t n);

#endif
