/* Stand-in for ole32.dll's CoCreateInstance and the Windows Firewall's COM classes, which Linux
 * lacks: Mono calls CoCreateInstance here for the three CLSIDs that Firewall.vb's getInstance asks
 * for. The objects have IUnknown, IDispatch's four slots (not implemented), then the slots of the
 * interfaces as stubs/NetFwTypeLib.vb declares them; only the members that Firewall.vb calls do
 * work. There is one profile, the current one; Add prints on standard output what it now holds. */
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t HRESULT;
typedef struct { uint32_t a; uint16_t b, c; uint8_t d[8]; } GUID;
typedef struct Obj {
    void **vtbl;
    const char *iid;
    int refs;
    char *name, *image;
    int32_t protocol, port;
    struct Obj **items;
    int count;
} Obj;

#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define REGDB_E_CLASSNOTREG ((HRESULT)0x80040154)

static int is(const GUID *g, const char *s)
{
    char b[37];
    snprintf(b, sizeof b, "%08X-%04X-%04X-%02X%02X-%02X%02X%02X%02X%02X%02X", g->a, g->b, g->c,
             g->d[0], g->d[1], g->d[2], g->d[3], g->d[4], g->d[5], g->d[6], g->d[7]);
    return strcmp(b, s) == 0;
}

/* Strings come as Mono's BSTRs: UTF-16, ending in a zero. */
static char *utf8(const uint16_t *s)
{
    size_t n = 0;
    while (s && s[n])
        n++;
    size_t in = 2 * n, left = 4 * n;
    char *src = (char *)s, *out = calloc(left + 1, 1), *p = out;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");
    iconv(cd, &src, &in, &p, &left);
    iconv_close(cd);
    return out;
}

static HRESULT notimpl(void) { return E_NOTIMPL; }

static uint32_t AddRef(Obj *o) { return ++o->refs; }

static uint32_t Release(Obj *o)
{
    if (--o->refs)
        return o->refs;
    free(o->name);
    free(o->image);
    free(o);
    return 0;
}

static HRESULT hand(Obj *o, Obj **out)
{
    AddRef(o);
    *out = o;
    return 0;
}

static HRESULT QueryInterface(Obj *o, const GUID *iid, void **out)
{
    if (!is(iid, "00000000-0000-0000-C000-000000000046") && !is(iid, o->iid)) {
        *out = NULL;
        return E_NOINTERFACE;
    }
    return hand(o, (Obj **)out);
}

#define SLOTS(...) { QueryInterface, AddRef, Release, notimpl, notimpl, notimpl, notimpl, __VA_ARGS__ }

static Obj apps;

static HRESULT Add(Obj *list, Obj *item)
{
    list->items = realloc(list->items, (list->count + 1) * sizeof *list->items);
    list->items[list->count++] = item;
    AddRef(item);
    if (list == &apps)
        printf("authorized application: %s, %s\n", item->name, item->image);
    else
        printf("open port: %d %s, %s\n", item->port,
               item->protocol == 6 ? "TCP" : item->protocol == 17 ? "UDP" : "other", item->name);
    fflush(stdout);
    return 0;
}

/* The one profile and its two collections live as long as the library; they start with the
 * reference that it holds. */
static void *appsVtbl[] = SLOTS(notimpl, Add), *portsVtbl[] = SLOTS(notimpl, Add);
static Obj apps = { appsVtbl, "644EFD52-CCF9-486C-97A2-39F352570B30", 1 };
static Obj ports = { portsVtbl, "C0E9D7FA-E07E-430A-B19A-090CE82D92E2", 1 };

static HRESULT get_GloballyOpenPorts(Obj *o, Obj **out) { return hand(&ports, out); }
static HRESULT get_AuthorizedApplications(Obj *o, Obj **out) { return hand(&apps, out); }
static void *profileVtbl[] = SLOTS(notimpl, notimpl, notimpl, notimpl, notimpl, notimpl, notimpl, notimpl,
                                   notimpl, notimpl, notimpl, get_GloballyOpenPorts, notimpl,
                                   get_AuthorizedApplications);
static Obj profile = { profileVtbl, "174A0DDA-E9F9-449D-993B-21AB667CA456", 1 };

static HRESULT get_CurrentProfile(Obj *o, Obj **out) { return hand(&profile, out); }
static void *policyVtbl[] = SLOTS(get_CurrentProfile);
static Obj policy = { policyVtbl, "D46D2478-9AC9-4008-9DC7-5563CE5536CC", 1 };

static HRESULT get_LocalPolicy(Obj *o, Obj **out) { return hand(&policy, out); }

static HRESULT put_Name(Obj *o, const uint16_t *s)
{
    free(o->name);
    o->name = utf8(s);
    return 0;
}

static HRESULT put_ProcessImageFileName(Obj *o, const uint16_t *s)
{
    free(o->image);
    o->image = utf8(s);
    return 0;
}

static HRESULT put_Protocol(Obj *o, int32_t v) { o->protocol = v; return 0; }
static HRESULT put_Port(Obj *o, int32_t v) { o->port = v; return 0; }

static void *mgrVtbl[] = SLOTS(get_LocalPolicy);
static void *appVtbl[] = SLOTS(notimpl, put_Name, notimpl, put_ProcessImageFileName);
static void *portVtbl[] = SLOTS(notimpl, put_Name, notimpl, notimpl, notimpl, put_Protocol, notimpl, put_Port);

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    Obj *o = calloc(1, sizeof *o);
    o->refs = 1;
    if (is(clsid, "304CE942-6E39-40D8-943A-B913C40C9CD4")) {
        o->vtbl = mgrVtbl;
        o->iid = "F7898AF5-CAC4-4632-A2EC-DA06E5111AF2";
    } else if (is(clsid, "EC9846B3-2762-4A6B-A214-6ACB603462D2")) {
        o->vtbl = appVtbl;
        o->iid = "B5E64FFA-C2C5-444E-A301-FB5E00018050";
    } else if (is(clsid, "0CA545C6-37AD-4A6C-BF92-9F7610067EF5")) {
        o->vtbl = portVtbl;
        o->iid = "E0483BA0-47FF-4D9C-A6D6-7741D0B195F7";
    } else {
        free(o);
        *out = NULL;
        return REGDB_E_CLASSNOTREG;
    }
    HRESULT hr = QueryInterface(o, iid, out);
    Release(o);
    return hr;
}
