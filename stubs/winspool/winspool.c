/* Stand-in for the Windows print spooler winspool.drv: only the functions FCUtils'
 * PrinterWrapper.PrintRawData calls (OpenPrinterW, OpenPrinter2W, GetPrinterDriverW,
 * StartDocPrinterW, StartPagePrinter, WritePrinter, EndPagePrinter, EndDocPrinter, ClosePrinter).
 * A printer is a CUPS queue of that name; a document's bytes are gathered in a temporary file and
 * handed to the queue unchanged with `lp -d NAME -o raw` when the document ends. The driver
 * information is not offered (GetPrinterDriverW fails), so the caller takes its default datatype;
 * the data always go raw. Built by FCUtils' build (stubs/winspool/winspool.props) into
 * libwinspool.so; FCUtils.dll.config maps winspool.drv to it under Mono. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <spawn.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

typedef struct {
    char name[256];
    char title[256];
    char tmp[64];
    FILE *fp;
} printer_t;

/* UTF-16 (as Mono hands CharSet.Unicode strings) to UTF-8. */
static void utf8(const uint16_t *s, char *out, size_t size)
{
    size_t n = 0;
    for (; s && *s && n + 4 < size; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++s - 0xDC00);
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = 0xC0 | (c >> 6); out[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[n++] = 0xE0 | (c >> 12); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xF0 | (c >> 18); out[n++] = 0x80 | ((c >> 12) & 0x3F); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
}

/* Runs a program with its arguments and answers its exit code (-1 if it could not run). */
static int run(char *const argv[])
{
    pid_t pid;
    int status;
    if (posix_spawnp(&pid, argv[0], NULL, NULL, argv, environ) != 0) return -1;
    if (waitpid(pid, &status, 0) < 0 || !WIFEXITED(status)) return -1;
    return WEXITSTATUS(status);
}

/* A printer opens if CUPS knows a queue of that name. */
int OpenPrinterW(const uint16_t *name, void **handle, void *defaults)
{
    printer_t *p = calloc(1, sizeof *p);
    utf8(name, p->name, sizeof p->name);
    char *argv[] = { "lpstat", "-p", p->name, NULL };
    if (!p->name[0] || run(argv) != 0) {
        free(p);
        *handle = NULL;
        errno = 1801; /* ERROR_INVALID_PRINTER_NAME */
        return 0;
    }
    *handle = p;
    return 1;
}

int OpenPrinter2W(const uint16_t *name, void **handle, void *defaults, void *options)
{
    return OpenPrinterW(name, handle, defaults);
}

int GetPrinterDriverW(void *handle, const uint16_t *env, uint32_t level, void *info, uint32_t size, uint32_t *needed)
{
    *needed = 0;
    errno = 50; /* ERROR_NOT_SUPPORTED */
    return 0;
}

/* DOC_INFO_1W: document name, output file, datatype. Answers a job number, 0 on failure. */
int StartDocPrinterW(void *handle, int level, const uint16_t **docInfo)
{
    printer_t *p = handle;
    if (!p || p->fp) return 0;
    utf8(docInfo ? docInfo[0] : NULL, p->title, sizeof p->title);
    strcpy(p->tmp, "/tmp/winspool-XXXXXX");
    int fd = mkstemp(p->tmp);
    if (fd < 0 || !(p->fp = fdopen(fd, "wb"))) return 0;
    return 1;
}

int StartPagePrinter(void *handle) { return handle && ((printer_t *)handle)->fp; }
int EndPagePrinter(void *handle) { return handle && ((printer_t *)handle)->fp; }

int WritePrinter(void *handle, const void *bytes, uint32_t count, uint32_t *written)
{
    printer_t *p = handle;
    *written = 0;
    if (!p || !p->fp) return 0;
    *written = (uint32_t)fwrite(bytes, 1, count, p->fp);
    return *written == count;
}

/* The gathered bytes go to the queue as they are. */
int EndDocPrinter(void *handle)
{
    printer_t *p = handle;
    if (!p || !p->fp) return 0;
    int ok = fclose(p->fp) == 0;
    p->fp = NULL;
    char *argv[] = { "lp", "-s", "-d", p->name, "-o", "raw", "-t", p->title[0] ? p->title : "raw", p->tmp, NULL };
    ok = ok && run(argv) == 0;
    unlink(p->tmp);
    return ok;
}

int ClosePrinter(void *handle)
{
    printer_t *p = handle;
    if (!p) return 0;
    if (p->fp) { fclose(p->fp); unlink(p->tmp); }
    free(p);
    return 1;
}
