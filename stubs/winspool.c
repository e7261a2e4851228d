/* Stand-in for the Windows spooler (winspool.drv) under Mono: the raw-printing calls that
 * 012's APIImpWINNT makes. Each job's bytes are appended to a file named after the printer in
 * the folder that WINSPOOL_DIR names (the working directory when unset).
 * Built by tests/run into stubs/bin/libwinspool.so, which Mono loads through the dllmap in
 * WelmeVoBridgeUSBNETImpresion.dll.config and LD_LIBRARY_PATH. */
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { char *pDocName, *pOutputFile, *pDataType; } DOC_INFO_1A;
typedef struct { char path[4096]; FILE *f; } Impresora;

int OpenPrinterA(const char *nombre, Impresora **h, void *def)
{
    const char *dir = getenv("WINSPOOL_DIR");
    Impresora *p;
    char *c;
    if (!nombre || !*nombre) { errno = 1801; return 0; } /* ERROR_INVALID_PRINTER_NAME */
    p = calloc(1, sizeof *p);
    snprintf(p->path, sizeof p->path, "%s/", dir && *dir ? dir : ".");
    c = p->path + strlen(p->path);
    strncat(p->path, nombre, sizeof p->path - strlen(p->path) - 1);
    for (; *c; c++) if (*c == '/') *c = '_';
    *h = p;
    return 1;
}

int StartDocPrinterA(Impresora *h, unsigned nivel, DOC_INFO_1A *di)
{
    h->f = fopen(h->path, "ab");
    return h->f ? 1 : 0;
}

int StartPagePrinter(Impresora *h) { return h->f != NULL; }

int WritePrinter(Impresora *h, const void *datos, unsigned n, unsigned *escritos)
{
    *escritos = h->f ? (unsigned)fwrite(datos, 1, n, h->f) : 0;
    return h->f && *escritos == n;
}

int EndPagePrinter(Impresora *h) { return h->f != NULL; }

int EndDocPrinter(Impresora *h)
{
    int ok = h->f && fclose(h->f) == 0;
    h->f = NULL;
    return ok;
}

int ClosePrinter(Impresora *h)
{
    if (h->f) fclose(h->f);
    free(h);
    return 1;
}
