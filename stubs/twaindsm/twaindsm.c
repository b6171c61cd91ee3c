/* Stand-in for the native TWAIN data source manager (twaindsm.dll / twain_32.dll, DSM_Entry); a scanner is a device.
 * Built by build.sh (step stubs) as out/bin/libtwaindsm.so and out/bin/libtwain_32.so: the names 007's DsmResolver and
 * Mono's DllImport probing for "twain_32.dll" look for on Linux. DSM_Entry is also exported as "#1" (ThTwain binds the
 * export by ordinal 1). Data structures follow twain.h for Windows (two-byte packing, TW_UINT32 = 32 bits, handles =
 * pointers); on Linux a TWAIN handle is the memory itself (malloc), as the Linux DSM's memory entry points have it.
 * The manager holds one source, "Dralanex Stand-in Scanner", whose feeder holds TWAINDSM_STANDIN_SHEETS generated pages
 * (environment, default 5). Enabled, it answers the next MSG_PROCESSEVENT with MSG_XFERREADY, hands each page out as a
 * native transfer (a packed DIB: 24-bit RGB, 8-bit gray or 1-bit by ICAP_PIXELTYPE), and once the feeder is empty
 * answers the next event with MSG_CLOSEDSREQ. CAP_XFERCOUNT limits the pages of one enable; CAP_SUPPORTEDCAPS lists the
 * capabilities it knows. No user interface. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#pragma pack(push, 2)
typedef struct { int16_t Whole; uint16_t Frac; } TW_FIX32;
typedef struct { uint16_t MajorNum, MinorNum, Language, Country; char Info[34]; } TW_VERSION;
typedef struct {
    uint32_t Id; TW_VERSION Version; uint16_t ProtocolMajor, ProtocolMinor; uint32_t SupportedGroups;
    char Manufacturer[34], ProductFamily[34], ProductName[34];
} TW_IDENTITY;
typedef struct { void *pEvent; uint16_t TWMessage; } TW_EVENT;
typedef struct { uint16_t Count; uint32_t EOJ; } TW_PENDINGXFERS;
typedef struct { uint16_t ConditionCode, Data; } TW_STATUS;
typedef struct { uint16_t ShowUI, ModalUI; void *hParent; } TW_USERINTERFACE;
typedef struct { uint16_t Cap, ConType; void *hContainer; } TW_CAPABILITY;
typedef struct { uint16_t ItemType; uint32_t Item; } TW_ONEVALUE;
typedef struct { uint16_t ItemType; uint32_t NumItems; uint16_t ItemList[4]; } TW_ARRAY;
typedef struct {
    TW_FIX32 XResolution, YResolution; int32_t ImageWidth, ImageLength; int16_t SamplesPerPixel, BitsPerSample[8];
    int16_t BitsPerPixel; uint16_t Planar; int16_t PixelType; uint16_t Compression;
} TW_IMAGEINFO;
typedef struct {
    uint32_t biSize; int32_t biWidth, biHeight; uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage; int32_t biXPelsPerMeter, biYPelsPerMeter; uint32_t biClrUsed, biClrImportant;
} BITMAPINFOHEADER;
#pragma pack(pop)

enum { RC_SUCCESS = 0, RC_FAILURE = 1, RC_CANCEL = 3, RC_DSEVENT = 4, RC_NOTDSEVENT = 5, RC_XFERDONE = 6, RC_ENDOFLIST = 7 };
enum { CC_SUCCESS = 0, CC_BUMMER = 1, CC_NODS = 3, CC_BADVALUE = 10, CC_SEQERROR = 11, CC_BADDEST = 12, CC_CAPUNSUPPORTED = 13 };
enum { DAT_CAPABILITY = 1, DAT_EVENT = 2, DAT_IDENTITY = 3, DAT_PARENT = 4, DAT_PENDINGXFERS = 5, DAT_STATUS = 8,
       DAT_USERINTERFACE = 9, DAT_IMAGEINFO = 0x101, DAT_IMAGENATIVEXFER = 0x104 };
enum { MSG_GET = 1, MSG_GETCURRENT = 2, MSG_GETDEFAULT = 3, MSG_GETFIRST = 4, MSG_GETNEXT = 5, MSG_SET = 6, MSG_RESET = 7,
       MSG_XFERREADY = 0x101, MSG_CLOSEDSREQ = 0x102, MSG_OPENDSM = 0x301, MSG_CLOSEDSM = 0x302, MSG_OPENDS = 0x401,
       MSG_CLOSEDS = 0x402, MSG_USERSELECT = 0x403, MSG_DISABLEDS = 0x501, MSG_ENABLEDS = 0x502, MSG_PROCESSEVENT = 0x601,
       MSG_ENDXFER = 0x701, MSG_STOPFEEDER = 0x702 };
enum { CAP_XFERCOUNT = 1, CAP_SUPPORTEDCAPS = 0x1005, ICAP_PIXELTYPE = 0x101, ICAP_XRESOLUTION = 0x1118 };
enum { TWON_ARRAY = 3, TWON_ONEVALUE = 5, TWTY_INT16 = 1, TWTY_UINT16 = 4, TWTY_BOOL = 6, TWTY_FIX32 = 7 };

/* TWAIN states: 1 nothing, 3 manager open, 4 source open, 5 enabled, 6 transfer ready, 7 transferring. */
static int state = 1, dsm_opened_by = 0, sheets_left, xfer_left, page_no, pixel_type = 2, dpi = 100, xfer_count = -1;
static uint16_t cond = CC_SUCCESS;
static const char *source_name = "Dralanex Stand-in Scanner";

static uint16_t fail(uint16_t cc) { cond = cc; return RC_FAILURE; }

static void source_identity(TW_IDENTITY *id)
{
    memset(id, 0, sizeof *id);
    id->Id = 2;
    id->Version.MajorNum = 1; id->Version.Language = 13; id->Version.Country = 1;
    strcpy(id->Version.Info, "stand-in 1.0");
    id->ProtocolMajor = 2; id->ProtocolMinor = 4; id->SupportedGroups = 3;
    strcpy(id->Manufacturer, "Dralanex"); strcpy(id->ProductFamily, "Stand-in"); strcpy(id->ProductName, source_name);
}

static int page_width(void) { return 85 * dpi / 100 * 2; }   /* A4-like page, 1/5 of its size at the dpi */
static int page_height(void) { return 117 * dpi / 100 * 2; }
static int bits(void) { return pixel_type == 0 ? 1 : pixel_type == 1 ? 8 : 24; }

/* A packed DIB (BITMAPINFOHEADER, palette, bottom-up rows): a white page with a black frame and as many bars as the page number. */
static void *make_dib(void)
{
    int w = page_width(), h = page_height(), b = bits(), colors = b <= 8 ? 1 << b : 0;
    int stride = (w * b + 31) / 32 * 4;
    size_t size = 40 + colors * 4 + (size_t)stride * h;
    uint8_t *dib = calloc(1, size), *px = dib + 40 + colors * 4;
    if (!dib) return NULL;
    BITMAPINFOHEADER *bih = (BITMAPINFOHEADER *)dib;
    bih->biSize = 40; bih->biWidth = w; bih->biHeight = h; bih->biPlanes = 1; bih->biBitCount = (uint16_t)b;
    bih->biSizeImage = (uint32_t)(stride * h); bih->biXPelsPerMeter = bih->biYPelsPerMeter = dpi * 10000 / 254;
    bih->biClrUsed = (uint32_t)colors;
    for (int i = 0; i < colors; i++) { uint8_t g = (uint8_t)(i * 255 / (colors - 1)); dib[40 + i * 4] = dib[41 + i * 4] = dib[42 + i * 4] = g; }
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            int bar = (y > h / 4 && y < h / 4 + h / 20 && x > w / 10 && (x - w / 10) / (w / 25 + 1) < 2 * page_no
                       && ((x - w / 10) / (w / 25 + 1)) % 2 == 0);
            int black = x < 3 || y < 3 || x >= w - 3 || y >= h - 3 || bar;
            uint8_t *row = px + (size_t)(h - 1 - y) * stride;
            if (b == 24) memset(row + x * 3, black ? 0 : 255, 3);
            else if (b == 8) row[x] = black ? 0 : 255;
            else if (!black) row[x / 8] |= (uint8_t)(0x80 >> (x % 8));
        }
    return dib;
}

static uint16_t capability(uint16_t msg, TW_CAPABILITY *cap)
{
    if (state < 4) return fail(CC_SEQERROR);
    if (msg == MSG_SET) {
        if (state != 4) return fail(CC_SEQERROR);
        if (cap->ConType != TWON_ONEVALUE || !cap->hContainer) return fail(CC_BADVALUE);
        TW_ONEVALUE *one = cap->hContainer;
        int v = one->ItemType == TWTY_FIX32 ? (int16_t)(one->Item & 0xFFFF)
              : one->ItemType == TWTY_INT16 ? (int16_t)(one->Item & 0xFFFF) : (int)(one->Item & 0xFFFF);
        if (cap->Cap == CAP_XFERCOUNT) { if (v == 0 || v < -1) return fail(CC_BADVALUE); xfer_count = v; }
        else if (cap->Cap == ICAP_PIXELTYPE) { if (v < 0 || v > 2) return fail(CC_BADVALUE); pixel_type = v; }
        else if (cap->Cap == ICAP_XRESOLUTION) { if (v < 50 || v > 600) return fail(CC_BADVALUE); dpi = v; }
        return RC_SUCCESS; /* other capabilities are accepted as they come */
    }
    if (msg == MSG_GET && cap->Cap == CAP_SUPPORTEDCAPS) {   /* the ids of the capabilities this source knows */
        TW_ARRAY *arr = malloc(sizeof *arr);
        arr->ItemType = TWTY_UINT16; arr->NumItems = 4;
        arr->ItemList[0] = CAP_XFERCOUNT; arr->ItemList[1] = ICAP_PIXELTYPE; arr->ItemList[2] = ICAP_XRESOLUTION; arr->ItemList[3] = CAP_SUPPORTEDCAPS;
        cap->ConType = TWON_ARRAY; cap->hContainer = arr;
        return RC_SUCCESS;
    }
    if (msg == MSG_GET || msg == MSG_GETCURRENT || msg == MSG_GETDEFAULT) {
        int v;
        if (cap->Cap == CAP_XFERCOUNT) v = msg == MSG_GETDEFAULT ? -1 : xfer_count;
        else if (cap->Cap == ICAP_PIXELTYPE) v = msg == MSG_GETDEFAULT ? 2 : pixel_type;
        else return fail(CC_CAPUNSUPPORTED);
        TW_ONEVALUE *one = malloc(sizeof *one);
        one->ItemType = cap->Cap == CAP_XFERCOUNT ? TWTY_INT16 : TWTY_UINT16; one->Item = (uint32_t)(uint16_t)v;
        cap->ConType = TWON_ONEVALUE; cap->hContainer = one;
        return RC_SUCCESS;
    }
    if (msg == MSG_RESET) { if (cap->Cap == CAP_XFERCOUNT) xfer_count = -1; else if (cap->Cap == ICAP_PIXELTYPE) pixel_type = 2; return RC_SUCCESS; }
    return fail(CC_CAPUNSUPPORTED);
}

static uint16_t to_manager(TW_IDENTITY *origin, uint16_t dat, uint16_t msg, void *data)
{
    if (dat == DAT_PARENT && msg == MSG_OPENDSM) {
        if (state >= 3) return fail(CC_SEQERROR);
        origin->Id = 1; dsm_opened_by = 1; state = 3; cond = CC_SUCCESS;
        return RC_SUCCESS;
    }
    if (state < 3 || origin->Id != (uint32_t)dsm_opened_by) return fail(CC_SEQERROR);
    if (dat == DAT_PARENT && msg == MSG_CLOSEDSM) {
        if (state > 3) return fail(CC_SEQERROR);
        state = 1; origin->Id = 0;
        return RC_SUCCESS;
    }
    if (dat == DAT_STATUS && msg == MSG_GET) { ((TW_STATUS *)data)->ConditionCode = cond; ((TW_STATUS *)data)->Data = 0; return RC_SUCCESS; }
    if (dat != DAT_IDENTITY) return fail(CC_BADVALUE);
    TW_IDENTITY *id = data;
    static int listed;
    switch (msg) {
    case MSG_GETFIRST: source_identity(id); listed = 1; return RC_SUCCESS;
    case MSG_GETNEXT: if (!listed) return fail(CC_SEQERROR); listed = 0; return RC_ENDOFLIST;
    case MSG_GETDEFAULT:
    case MSG_USERSELECT: source_identity(id); return RC_SUCCESS;   /* one source: the selection needs no dialog */
    case MSG_OPENDS:
        if (state != 3) return fail(CC_SEQERROR);
        if (id->ProductName[0] && strcmp(id->ProductName, source_name) != 0) return fail(CC_NODS);
        source_identity(id); state = 4; xfer_count = -1; pixel_type = 2; dpi = 100;
        return RC_SUCCESS;
    case MSG_CLOSEDS:
        if (state != 4) return fail(CC_SEQERROR);
        state = 3;
        return RC_SUCCESS;
    }
    return fail(CC_BADVALUE);
}

static uint16_t to_source(uint16_t dg, uint16_t dat, uint16_t msg, void *data)
{
    if (dg == 1 && dat == DAT_STATUS && msg == MSG_GET) { ((TW_STATUS *)data)->ConditionCode = cond; ((TW_STATUS *)data)->Data = 0; cond = CC_SUCCESS; return RC_SUCCESS; }
    if (dg == 1 && dat == DAT_CAPABILITY) return capability(msg, data);
    if (dg == 1 && dat == DAT_USERINTERFACE && msg == MSG_ENABLEDS) {
        if (state != 4) return fail(CC_SEQERROR);
        const char *s = getenv("TWAINDSM_STANDIN_SHEETS");
        sheets_left = s ? atoi(s) : 5; page_no = 0;
        xfer_left = xfer_count > 0 && xfer_count < sheets_left ? xfer_count : sheets_left;
        state = 5;
        return RC_SUCCESS;
    }
    if (dg == 1 && dat == DAT_USERINTERFACE && msg == MSG_DISABLEDS) {
        if (state != 5) return fail(CC_SEQERROR);
        state = 4;
        return RC_SUCCESS;
    }
    if (dg == 1 && dat == DAT_EVENT && msg == MSG_PROCESSEVENT) {
        TW_EVENT *ev = data;
        ev->TWMessage = 0;
        if (state != 5) return RC_NOTDSEVENT;
        ev->TWMessage = xfer_left > 0 ? MSG_XFERREADY : MSG_CLOSEDSREQ;
        if (xfer_left > 0) state = 6;
        return RC_DSEVENT;
    }
    if (dg == 2 && dat == DAT_IMAGEINFO && msg == MSG_GET) {
        if (state != 6 && state != 7) return fail(CC_SEQERROR);
        TW_IMAGEINFO *ii = data;
        memset(ii, 0, sizeof *ii);
        ii->XResolution.Whole = ii->YResolution.Whole = (int16_t)dpi;
        ii->ImageWidth = page_width(); ii->ImageLength = page_height();
        ii->SamplesPerPixel = pixel_type == 2 ? 3 : 1;
        for (int i = 0; i < ii->SamplesPerPixel; i++) ii->BitsPerSample[i] = pixel_type == 0 ? 1 : 8;
        ii->BitsPerPixel = (int16_t)bits(); ii->PixelType = (int16_t)pixel_type; ii->Compression = 0;
        return RC_SUCCESS;
    }
    if (dg == 2 && dat == DAT_IMAGENATIVEXFER && msg == MSG_GET) {
        if (state != 6) return fail(CC_SEQERROR);
        page_no++;
        void *dib = make_dib();
        if (!dib) return fail(CC_BUMMER);
        *(void **)data = dib;   /* the application owns and frees the handle */
        state = 7;
        return RC_XFERDONE;
    }
    if (dg == 1 && dat == DAT_PENDINGXFERS) {
        TW_PENDINGXFERS *p = data;
        if (msg == MSG_ENDXFER) {
            if (state != 6 && state != 7) return fail(CC_SEQERROR);
            if (state == 6) page_no++;  /* a page not transferred is discarded */
            sheets_left--; xfer_left--;
            p->Count = (uint16_t)(xfer_left > 0 ? xfer_left : 0); p->EOJ = 0;
            state = xfer_left > 0 ? 6 : 5;
            return RC_SUCCESS;
        }
        if (msg == MSG_RESET) {
            if (state != 6) return fail(CC_SEQERROR);
            xfer_left = 0; p->Count = 0; p->EOJ = 0; state = 5;
            return RC_SUCCESS;
        }
        if (msg == MSG_STOPFEEDER) {
            if (state != 6 && state != 7) return fail(CC_SEQERROR);
            if (xfer_left > 1) xfer_left = 1;   /* the sheet in the feeder still comes out */
            p->Count = (uint16_t)xfer_left;
            return RC_SUCCESS;
        }
        if (msg == MSG_GET) { p->Count = (uint16_t)(state >= 6 ? xfer_left : 0); p->EOJ = 0; return RC_SUCCESS; }
    }
    return fail(CC_BADVALUE);
}

uint16_t DSM_Entry(TW_IDENTITY *origin, TW_IDENTITY *dest, uint32_t dg, uint16_t dat, uint16_t msg, void *data)
{
    dg &= 0xFFFF;  /* callers that declare DG as a 16-bit value leave the upper half undefined */
    if (!origin) return RC_FAILURE;
    if (!dest) return to_manager(origin, dat, msg, data);
    if (state < 4 || dest->Id != 2 || origin->Id != (uint32_t)dsm_opened_by) return fail(CC_BADDEST);
    return to_source((uint16_t)dg, dat, msg, data);
}

/* The export by ordinal 1 of twain_32.dll, by name on ELF. */
__asm__(".globl \"#1\"\n.set \"#1\", DSM_Entry");
