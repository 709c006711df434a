/* Stand-in for Windows' COM runtime (ole32's CoCreateInstance) and Explorer's notification
   area (the COM class TrayNotify), neither of which these machines have. Mono creates a
   ComImport class through CoCreateInstance in "ole32.dll", so this builds to libole32.so:
       gcc -shared -fPIC -o stubs/libole32.so stubs/traynotify.c
   The tray's icons live in the text file named by TRAYNOTIFY_ICONS, one icon a line:
   its preference, a tab, the owning program's Windows path, a tab, its tip. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { uint32_t a; uint16_t b, c; uint8_t d[8]; } GUID;

/* On Mono under Linux the CharSet.Auto strings marshal as UTF-8 char* */
typedef struct {
    char *pszExeName;
    char *pszTip;
    void *hIcon;
    void *hWnd;
    uint32_t dwPreference;
    uint32_t uID;
    GUID GuidItem;
} NOTIFYITEM;

typedef struct Callback Callback;
struct Callback {
    struct {
        int32_t (*QueryInterface)(Callback *, const GUID *, void **);
        uint32_t (*AddRef)(Callback *);
        uint32_t (*Release)(Callback *);
        int32_t (*Notify)(Callback *, uint32_t, NOTIFYITEM *);
    } *vtbl;
};

typedef struct Tray Tray;
typedef struct {
    int32_t (*QueryInterface)(Tray *, const GUID *, void **);
    uint32_t (*AddRef)(Tray *);
    uint32_t (*Release)(Tray *);
    int32_t (*RegisterCallback)(Tray *, Callback *);
    int32_t (*SetPreference)(Tray *, const NOTIFYITEM *);
} TrayVtbl;
struct Tray { const TrayVtbl *vtbl; uint32_t refs; Callback *cb; };

static const GUID CLSID_TrayNotify = {0x25DEAD04, 0x1EAC, 0x4911, {0x9E, 0x3A, 0xAD, 0x0A, 0x4A, 0xB5, 0x60, 0xFD}};
static const GUID IID_ITrayNotify = {0xFB852B2C, 0x6BAD, 0x4605, {0x95, 0x51, 0xF1, 0x5F, 0x87, 0x83, 0x09, 0x35}};
static const GUID IID_IUnknown = {0, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};

#define E_NOINTERFACE ((int32_t)0x80004002)
#define E_FAIL ((int32_t)0x80004005)
#define CLASS_E_CLASSNOTAVAILABLE ((int32_t)0x80040111)

/* The whole icon file, or NULL */
static char *read_icons(void)
{
    FILE *f = fopen(getenv("TRAYNOTIFY_ICONS") ? getenv("TRAYNOTIFY_ICONS") : "", "rb");
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    rewind(f);
    char *text = calloc(1, size + 1);
    fread(text, 1, size, f);
    fclose(f);
    return text;
}

static uint32_t tray_addref(Tray *t) { return ++t->refs; }

static uint32_t tray_release(Tray *t)
{
    uint32_t refs = --t->refs;
    if (!refs) {
        if (t->cb)
            t->cb->vtbl->Release(t->cb);
        free(t);
    }
    return refs;
}

static int32_t tray_query(Tray *t, const GUID *iid, void **out)
{
    if (memcmp(iid, &IID_IUnknown, sizeof(GUID)) && memcmp(iid, &IID_ITrayNotify, sizeof(GUID))) {
        *out = NULL;
        return E_NOINTERFACE;
    }
    *out = t;
    tray_addref(t);
    return 0;
}

/* Calls back for each line of the icon file, cut in place at its line end */
static void each_icon(char *text, void (*found)(char *line, uint32_t id, void *arg), void *arg)
{
    uint32_t id = 0;
    for (char *line = text; line && *line; id++) {
        char *end = line + strcspn(line, "\n");
        char *next = *end ? end + 1 : NULL;
        *end = 0;
        if (end > line && end[-1] == '\r')
            end[-1] = 0;
        found(line, id, arg);
        line = next;
    }
}

static void notify_icon(char *line, uint32_t id, void *arg)
{
    Callback *cb = arg;
    NOTIFYITEM item = {0};
    item.dwPreference = (uint32_t)strtoul(line, &item.pszExeName, 10);
    item.pszExeName += *item.pszExeName == '\t';
    item.pszTip = item.pszExeName + strcspn(item.pszExeName, "\t");
    if (*item.pszTip)
        *item.pszTip++ = 0;
    item.uID = id;
    cb->vtbl->Notify(cb, 0, &item);
}

/* Keeps the callback (NULL drops it) and tells it of every icon in the file */
static int32_t tray_register(Tray *t, Callback *cb)
{
    if (cb)
        cb->vtbl->AddRef(cb);
    if (t->cb)
        t->cb->vtbl->Release(t->cb);
    t->cb = cb;
    if (cb) {
        char *text = read_icons();
        each_icon(text, notify_icon, cb);
        free(text);
    }
    return 0;
}

typedef struct { const NOTIFYITEM *item; FILE *out; } Rewrite;

static void rewrite_icon(char *line, uint32_t id, void *arg)
{
    Rewrite *rw = arg;
    if (id == rw->item->uID)
        fprintf(rw->out, "%u%s\n", rw->item->dwPreference, line + strspn(line, "0123456789"));
    else
        fprintf(rw->out, "%s\n", line);
}

/* Writes the item's new preference into its line (uID is the line's index) */
static int32_t tray_set_preference(Tray *t, const NOTIFYITEM *item)
{
    char *text = read_icons();
    Rewrite rw = {item, text ? fopen(getenv("TRAYNOTIFY_ICONS"), "wb") : NULL};
    if (!rw.out) {
        free(text);
        return E_FAIL;
    }
    each_icon(text, rewrite_icon, &rw);
    fclose(rw.out);
    free(text);
    return 0;
}

static const TrayVtbl tray_vtbl = {tray_query, tray_addref, tray_release, tray_register, tray_set_preference};

int32_t CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    *out = NULL;
    if (memcmp(clsid, &CLSID_TrayNotify, sizeof(GUID)))
        return CLASS_E_CLASSNOTAVAILABLE;
    Tray *t = calloc(1, sizeof(Tray));
    t->vtbl = &tray_vtbl;
    t->refs = 1;
    int32_t hr = tray_query(t, iid, out);
    tray_release(t);
    return hr;
}
