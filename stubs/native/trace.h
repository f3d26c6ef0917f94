/* Shared by the native stand-ins: appends one line to the file named by VOCE_TRACE, else to
   standard error. */
#ifndef VOCE_TRACE_H
#define VOCE_TRACE_H
#include <fcntl.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

static void trace(const char *fmt, ...)
{
    char line[4096];
    va_list ap;
    va_start(ap, fmt);
    int n = vsnprintf(line, sizeof line - 1, fmt, ap);
    va_end(ap);
    if (n < 0) return;
    if (n > (int)sizeof line - 2) n = sizeof line - 2;
    line[n++] = '\n';
    const char *path = getenv("VOCE_TRACE");
    int fd = (path && *path) ? open(path, O_WRONLY | O_CREAT | O_APPEND, 0644) : 2;
    if (fd < 0) return;
    ssize_t written = write(fd, line, n);
    (void)written;
    if (fd != 2) close(fd);
}
#endif
