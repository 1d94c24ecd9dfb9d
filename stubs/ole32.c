/* Stand-in for ole32's CoCreateInstance and for the Excel it starts (Mono looks for libole32.so
   on LD_LIBRARY_PATH). Excel is a host program and the printer a device, so neither is rebuilt:
   Excel's CLSID gets a plain Excel, one object per interface of stubs/Excel.vb, each with
   QueryInterface, AddRef, Release and that interface's members in the same order. The Application
   flags are kept; Workbooks.Open opens a saved workbook and counts its sheets in its
   xl/workbook.xml (unzip -p), and a file it cannot read fails as Excel does; Worksheet.PrintOut
   stands in for the printer: it appends "workbook<TAB>sheet number<TAB>copies<TAB>printer" (empty
   for the default printer) to the file that EXCEL_PRINTOUT names, else to standard error. Close
   and Quit have nothing more to end; Release frees each object. Any other CLSID is not
   registered. */
#include <fcntl.h>
#include <iconv.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

typedef int32_t HRESULT;
typedef uint16_t *BSTR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
typedef struct {
    uint16_t vt, r1, r2, r3;
    union { int32_t lVal; BSTR bstrVal; void *punkVal; struct { void *p1, *p2; } rec; } u;
} VARIANT;

#define S_OK 0
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define DISP_E_BADINDEX ((HRESULT)0x8002000B)
#define REGDB_E_CLASSNOTREG ((HRESULT)0x80040154)
#define XL_E_FAILED ((HRESULT)0x800A03EC)
#define VT_I4 3
#define VT_BSTR 8
#define VT_UNKNOWN 13

typedef void (*fn)(void);
typedef struct obj {
    const fn *vtbl;
    uint32_t iid;               /* first part of its interface id {iid-0000-0000-C000-000000000046} */
    int refs;
    struct obj *parent;         /* the object it came from, kept while this one lives */
    int16_t flags[3];           /* Application: AlertBeforeOverwriting, DisplayAlerts, ScreenUpdating */
    char *path;                 /* Workbook: the file opened */
    int32_t count, index;       /* Workbook: its sheets; Worksheet: its number */
} obj;

/* Excel's class and interface ids and IUnknown's all end in 0000-0000-C000-000000000046. */
static int ole_id(const GUID *g, uint32_t d1)
{
    static const uint8_t tail[8] = {0xC0, 0, 0, 0, 0, 0, 0, 0x46};
    return g->d1 == d1 && g->d2 == 0 && g->d3 == 0 && memcmp(g->d4, tail, 8) == 0;
}

static HRESULT QueryInterface(obj *o, const GUID *iid, void **out)
{
    if (!ole_id(iid, 0) && !ole_id(iid, o->iid)) {
        *out = NULL;
        return E_NOINTERFACE;
    }
    __atomic_add_fetch(&o->refs, 1, __ATOMIC_SEQ_CST);
    *out = o;
    return S_OK;
}

static uint32_t AddRef(obj *o)
{
    return __atomic_add_fetch(&o->refs, 1, __ATOMIC_SEQ_CST);
}

static uint32_t Release(obj *o)
{
    int n = __atomic_sub_fetch(&o->refs, 1, __ATOMIC_SEQ_CST);
    if (n == 0) {
        if (o->parent) Release(o->parent);
        free(o->path);
        free(o);
    }
    return n;
}

static obj *make(const fn *vtbl, uint32_t iid, obj *parent)
{
    obj *o = calloc(1, sizeof *o);
    o->vtbl = vtbl;
    o->iid = iid;
    o->refs = 1;
    o->parent = parent;
    if (parent) AddRef(parent);
    return o;
}

static char *utf8(BSTR s)
{
    size_t len = 0, outleft;
    char *in = (char *)s, *out, *op;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");

    while (s[len]) len++;
    len *= 2;
    outleft = len * 2 + 1;
    out = op = calloc(outleft, 1);
    iconv(cd, &in, &len, &op, &outleft);
    iconv_close(cd);
    return out;
}

/* Counts the <sheet> elements of the workbook's xl/workbook.xml; 0 when it cannot be read. */
static int count_sheets(const char *path)
{
    char *argv[] = {"unzip", "-p", (char *)path, "xl/workbook.xml", NULL};
    char buf[4096], *xml = calloc(1, 1), *p;
    size_t len = 0;
    ssize_t r;
    int fd[2], n = 0;
    pid_t pid = 0;
    posix_spawn_file_actions_t fa;

    if (pipe(fd) != 0) return 0;
    posix_spawn_file_actions_init(&fa);
    posix_spawn_file_actions_adddup2(&fa, fd[1], 1);
    posix_spawn_file_actions_addclose(&fa, fd[0]);
    posix_spawn_file_actions_addopen(&fa, 2, "/dev/null", O_WRONLY, 0);
    if (posix_spawnp(&pid, "unzip", &fa, NULL, argv, environ) != 0) pid = 0;
    posix_spawn_file_actions_destroy(&fa);
    close(fd[1]);
    while ((r = read(fd[0], buf, sizeof buf)) > 0) {
        xml = realloc(xml, len + r + 1);
        memcpy(xml + len, buf, r);
        xml[len += r] = '\0';
    }
    close(fd[0]);
    if (pid) waitpid(pid, NULL, 0);
    for (p = xml; (p = strstr(p, "sheet")); p += 5)
        if (p > xml && strchr("<:", p[-1]) && p[5] && strchr(" />", p[5])) n++;
    free(xml);
    return n;
}

/* Worksheet */
static HRESULT PrintOut(obj *o, VARIANT from, VARIANT to, VARIANT copies, VARIANT preview,
                        VARIANT printer, VARIANT print_to_file, VARIANT collate, VARIANT file_name)
{
    const char *name = getenv("EXCEL_PRINTOUT");
    FILE *f = name ? fopen(name, "a") : stderr;
    char *printer_name = printer.vt == VT_BSTR ? utf8(printer.u.bstrVal) : NULL;

    if (!f) {
        free(printer_name);
        return XL_E_FAILED;
    }
    fprintf(f, "%s\t%d\t%d\t%s\n", o->parent->parent->path, o->index,
            copies.vt == VT_I4 ? copies.u.lVal : 1, printer_name ? printer_name : "");
    free(printer_name);
    if (f != stderr) fclose(f);
    return S_OK;
}

static const fn sheet_vtbl[] = {(fn)QueryInterface, (fn)AddRef, (fn)Release, (fn)PrintOut};

/* Sheets */
static HRESULT get_Count(obj *o, int32_t *out)
{
    *out = o->parent->count;
    return S_OK;
}

static HRESULT get_Item(obj *o, VARIANT index, VARIANT *out)
{
    obj *sheet;

    if (index.vt != VT_I4 || index.u.lVal < 1 || index.u.lVal > o->parent->count) return DISP_E_BADINDEX;
    sheet = make(sheet_vtbl, 0x208D8, o);
    sheet->index = index.u.lVal;
    memset(out, 0, sizeof *out);
    out->vt = VT_UNKNOWN;
    out->u.punkVal = sheet;
    return S_OK;
}

static const fn sheets_vtbl[] = {(fn)QueryInterface, (fn)AddRef, (fn)Release, (fn)get_Count, (fn)get_Item};

/* Workbook */
static HRESULT get_Worksheets(obj *o, obj **out)
{
    *out = make(sheets_vtbl, 0x208D7, o);
    return S_OK;
}

static HRESULT Workbook_Close(obj *o, VARIANT save_changes, VARIANT file_name, VARIANT route)
{
    return S_OK;
}

static const fn book_vtbl[] = {(fn)QueryInterface, (fn)AddRef, (fn)Release, (fn)get_Worksheets, (fn)Workbook_Close};

/* Workbooks: Open's fourteen optional arguments are not used. */
static HRESULT Open(obj *o, BSTR file_name, VARIANT a1, VARIANT a2, VARIANT a3, VARIANT a4, VARIANT a5,
                    VARIANT a6, VARIANT a7, VARIANT a8, VARIANT a9, VARIANT a10, VARIANT a11, VARIANT a12,
                    VARIANT a13, VARIANT a14, obj **out)
{
    char *path = utf8(file_name);
    int count = count_sheets(path);

    *out = NULL;
    if (count == 0) {
        free(path);
        return XL_E_FAILED;
    }
    *out = make(book_vtbl, 0x208DA, o);
    (*out)->path = path;
    (*out)->count = count;
    return S_OK;
}

static HRESULT Workbooks_Close(obj *o)
{
    return S_OK;
}

static const fn books_vtbl[] = {(fn)QueryInterface, (fn)AddRef, (fn)Release, (fn)Open, (fn)Workbooks_Close};

/* Application */
#define FLAG(name, i)                                                                      \
    static HRESULT get_##name(obj *o, int16_t *out) { *out = o->flags[i]; return S_OK; } \
    static HRESULT put_##name(obj *o, int16_t value) { o->flags[i] = value; return S_OK; }
FLAG(AlertBeforeOverwriting, 0)
FLAG(DisplayAlerts, 1)
FLAG(ScreenUpdating, 2)

static HRESULT get_Workbooks(obj *o, obj **out)
{
    *out = make(books_vtbl, 0x208DB, o);
    return S_OK;
}

static HRESULT Quit(obj *o)
{
    return S_OK;
}

static const fn app_vtbl[] = {(fn)QueryInterface, (fn)AddRef, (fn)Release,
    (fn)get_AlertBeforeOverwriting, (fn)put_AlertBeforeOverwriting, (fn)get_DisplayAlerts,
    (fn)put_DisplayAlerts, (fn)get_ScreenUpdating, (fn)put_ScreenUpdating, (fn)get_Workbooks, (fn)Quit};

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    obj *app;
    HRESULT hr;

    if (!ole_id(clsid, 0x24500)) {
        *out = NULL;
        return REGDB_E_CLASSNOTREG;
    }
    app = make(app_vtbl, 0x208D5, NULL);
    app->flags[0] = app->flags[1] = app->flags[2] = -1;    /* Excel starts with each one on */
    hr = QueryInterface(app, iid, out);
    Release(app);
    return hr;
}
