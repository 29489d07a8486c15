/* Stand-in for Windows' kernel32 CopyFileA, mapped by Mono's dllmap (MiraTecTool.exe.config).
   Returns non-zero on success, 0 on failure: missing source, source and target the same file,
   target exists while bFailIfExists is set, or any read/write error. Backslashes become slashes;
   the file mode is copied with the data, as Windows copies the attributes.
   Build: gcc -shared -fPIC -o libkernel32stub.so copyfile.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

static char *unixpath(const char *p)
{
    char *s = strdup(p), *c;
    for (c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

int CopyFileA(const char *existing, const char *target, int bFailIfExists)
{
    char *src = unixpath(existing), *dst = unixpath(target), buf[65536];
    struct stat ss, ds;
    FILE *in = NULL, *out = NULL;
    size_t n;
    int ok = 0;

    if (stat(src, &ss) != 0 || !S_ISREG(ss.st_mode))
        goto done;
    if (stat(dst, &ds) == 0 && (bFailIfExists || (ss.st_dev == ds.st_dev && ss.st_ino == ds.st_ino)))
        goto done;
    if (!(in = fopen(src, "rb")) || !(out = fopen(dst, "wb")))
        goto done;
    fchmod(fileno(out), ss.st_mode & 07777);
    ok = 1;
    while ((n = fread(buf, 1, sizeof buf, in)) > 0)
        if (fwrite(buf, 1, n, out) != n) { ok = 0; break; }
    if (ferror(in)) ok = 0;
done:
    if (in) fclose(in);
    if (out && fclose(out) != 0) ok = 0;
    free(src);
    free(dst);
    return ok;
}
