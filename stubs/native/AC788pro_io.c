/* AC788pro_io: stands in for AC788pro_io.dll, the unit's flashing library that the updater calls to
 * write a new OS image (_1234yfUpdateOS, \SDMemory\i\nk*.bin) or boot logo (_1234yfUpdateBootLoaderLogo,
 * \SDMemory\i\splash.bmp). There is no flash here: each call reads the whole file it is given (CE paths
 * reach the unit through the cefs library) and answers TRUE, as the real call does on success, or
 * FALSE when the file cannot be read. Env AC788PRO_IO_TRACE=1 logs each call to stderr. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

static int32_t flash(const char *what, const char *name)
{
    char buf[65536];
    long long n = 0;
    size_t r;
    FILE *f = name ? fopen(name, "rb") : NULL;
    if (f) {
        while ((r = fread(buf, 1, sizeof buf, f)) > 0) n += (long long)r;
        if (ferror(f)) n = -1;
        fclose(f);
    }
    if (getenv("AC788PRO_IO_TRACE")) fprintf(stderr, "AC788pro_io: %s %s: %lld bytes%s\n", what, name ? name : "(null)", f ? n : -1LL, f && n >= 0 ? "" : ", failed");
    return f && n >= 0;
}

int32_t _1234yfUpdateOS(const char *fileName, int32_t bSafe) { (void)bSafe; return flash("UpdateOS", fileName); }
int32_t _1234yfUpdateBootLoaderLogo(const char *fileName) { return flash("UpdateBootLoaderLogo", fileName); }
