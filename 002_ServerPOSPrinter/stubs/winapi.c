/*
 * Stand-in for the Windows DLLs that ServerPOSPrinter calls (user32.dll, kernel32.dll and
 * winspool.drv), built as one shared library for Mono on Linux; ServerPOSPrinter.exe.config maps
 * the three DLL names to it. There is no console window, so ShowWindow and GetConsoleWindow do
 * nothing. The spooler functions hand each raw job to the CUPS queue of the same name.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <cups/cups.h>

typedef struct { void *pDatatype; void *pDevMode; int DesiredAccess; } PRINTER_DEFAULTS;
typedef struct { uint16_t *pDocName; uint16_t *pOutputFile; uint16_t *pDataType; } DOCINFOW;
typedef struct { char *name; int job; int doc_open; } PRINTER;

static __thread int last_error;

static int fail(int code) { last_error = code; return 0; }

int ShowWindow(void *hWnd, int nCmdShow) { return 0; }

void *GetConsoleWindow(void) { return NULL; }

int GetLastError(void) { return last_error; }

int OpenPrinterA(const char *pPrinterName, PRINTER **phPrinter, PRINTER_DEFAULTS *pDefault)
{
    cups_dest_t *dest = cupsGetNamedDest(CUPS_HTTP_DEFAULT, pPrinterName, NULL);
    if (dest == NULL)
        return fail(IPP_STATUS_ERROR_NOT_FOUND);
    cupsFreeDests(1, dest);
    *phPrinter = calloc(1, sizeof(PRINTER));
    (*phPrinter)->name = strdup(pPrinterName);
    return 1;
}

/* The document name, for the job's title; characters past ASCII become '?'. */
static void ascii(const uint16_t *w, char *out, size_t size)
{
    size_t n = 0;
    for (; w != NULL && *w != 0 && n + 1 < size; w++)
        out[n++] = *w < 0x80 ? (char)*w : '?';
    out[n] = 0;
}

int StartDocPrinterW(PRINTER *hPrinter, int level, DOCINFOW *pDI)
{
    char title[256];
    ascii(pDI->pDocName, title, sizeof(title));
    hPrinter->job = cupsCreateJob(CUPS_HTTP_DEFAULT, hPrinter->name, title, 0, NULL);
    if (hPrinter->job == 0)
        return fail(cupsLastError());
    if (cupsStartDocument(CUPS_HTTP_DEFAULT, hPrinter->name, hPrinter->job, title, CUPS_FORMAT_RAW, 1) != HTTP_STATUS_CONTINUE) {
        cupsCancelJob2(CUPS_HTTP_DEFAULT, hPrinter->name, hPrinter->job, 0);
        return fail(cupsLastError());
    }
    hPrinter->doc_open = 1;
    return 1;
}

int StartPagePrinter(PRINTER *hPrinter) { return hPrinter->doc_open; }

int EndPagePrinter(PRINTER *hPrinter) { return hPrinter->doc_open; }

int WritePrinter(PRINTER *hPrinter, const char *pBytes, int dwCount, int *dwWritten)
{
    *dwWritten = 0;
    if (!hPrinter->doc_open)
        return fail(IPP_STATUS_ERROR_INTERNAL);
    if (cupsWriteRequestData(CUPS_HTTP_DEFAULT, pBytes, (size_t)dwCount) != HTTP_STATUS_CONTINUE)
        return fail(cupsLastError());
    *dwWritten = dwCount;
    return 1;
}

int EndDocPrinter(PRINTER *hPrinter)
{
    if (!hPrinter->doc_open)
        return fail(IPP_STATUS_ERROR_INTERNAL);
    hPrinter->doc_open = 0;
    if (cupsFinishDocument(CUPS_HTTP_DEFAULT, hPrinter->name) != IPP_STATUS_OK)
        return fail(cupsLastError());
    return 1;
}

int ClosePrinter(PRINTER *hPrinter)
{
    free(hPrinter->name);
    free(hPrinter);
    return 1;
}
