/*
 * GPEngine stand-in: a plain replacement for the native image engine GP-x86.dll / GP-x64.dll that
 * GPInterfaceNET calls (exports CreateImage and ProcessImage). The real engine is the maker's own
 * library and can't be had. This one uses no image library and reads and writes one format,
 * uncompressed TIFF. It holds a pixmap: the one handed to CreateFromMemoryPixmap, or the current
 * page of a file LoadFromFile (a path in the host's form, backslash-separated, as the managed side
 * takes it under MONO_IOMAP) and SeekToPage read when that page is an uncompressed TIFF page of
 * 1-bit or 8-bit grey, RGB or RGBA. On it it does GetInfo, GetRawTile, ConvertColorspace, Scale
 * (nearest pixel), GetTile (a region scaled, nearest pixel, into the tile's size and pixel type),
 * SetRawTile (clipped to the image), Painter's Fill (other commands rc_UnsupportedFeature) and
 * SaveToFile (TIFF only: one uncompressed page in the pixel type asked, the compression asked not
 * applied; Append adds it at the end of the file's chain of image directories), besides SetCallback
 * and DestroyImage. Of a compressed TIFF page or a GIF it reads the structure only: the TIFF's chain
 * of image directories (a page each: width, height, samples, bits per sample, photometric) or the
 * GIF's logical screen and image descriptors (a frame each, the screen's size, indexed); GetInfo and
 * SeekToPage answer from that, and the pixel tasks answer rc_UnsupportedFeature for such a page.
 * Every other task and picture format gets rc_UnsupportedFeature.
 * Built with gcc into libgpengine.so by 004_GPInterfaceNET/GPInterfaceNET.csproj; Mono maps both
 * DLL names to it through GPInterfaceNET.dll.config.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#if defined(_WIN32)
#define GP_API __declspec(dllexport)
#define GP_CALL __stdcall
#else
#define GP_API __attribute__((visibility("default")))
#define GP_CALL
#endif

/* Utils.ERetcode */
enum { rc_Ok = 0, rc_InvalidParameter = 1231976016, rc_OutOfMemory = 1330472301,
       rc_UnsupportedFeature = 1433301830, rc_ImageDataMissing = 1229213033, rc_BadData = 1113678916,
       rc_FileNotFound = 1179534916, rc_FileLoadingFailed = 1179403873, rc_FileFormatNotSupported = 1179012691,
       rc_FileIOError = 1179209541 };

/* GPInterface.TaskId */
enum { DestroyImage = 0, GetInfo = 1, CreateFromMemoryPixmap = 8, LoadFromFile = 9, SeekToPage = 10, SaveToFile = 11,
       GetRawTile = 12, GetTile = 13, SetRawTile = 14, ConvertColorspace = 15, Scale = 17, SetCallback = 24, Painter = 25 };

/* Utils.PixelType */
enum { PT_MONO = 16843009u, PT_GRAY_8 = 16843016u, PT_GRAY_16 = 16843024u,
       PT_INDEXED_1 = 33620225u, PT_INDEXED_4 = 33620228u, PT_INDEXED_8 = 33620232u,
       PT_RGB_24 = 50397960u, PT_RGBX_32 = 1124140040u, PT_RGBA_32 = 2197881864u,
       PT_RGB_48 = 50397968u, PT_RGBA_64 = 2197881872u, PT_CMYK_32 = 83952648u, PT_Unknown = 1073676288u };

/* Utils.PictureFormat */
#define PF_TIFF 10376293542875711046ull
#define PF_GIF 14411518808781571616ull

/* The task structs of GPInterface.cs (Pack = 1) */
#pragma pack(push, 1)
typedef struct {
    int32_t width, height, stride;
    uint32_t pixelType;
    uint32_t palette[256];
    uint8_t *scan0;
} MemoryPixmap;

typedef struct { MemoryPixmap mpx; uint64_t backgroundColor; } Data_CreateImage;

typedef struct {
    void *exif; int32_t exifSize; void *icc; int32_t iccSize;
    void *iptc; int32_t iptcSize; void *xmp; int32_t xmpSize; int32_t expandBinaryToReadable;
} Data_Metadata;

typedef struct {
    intptr_t pageIdx, width, height, pages;
    uint64_t pictureFormat;
    uint32_t pixelType;
    float xres, yres;
    uint8_t isEmpty;
    uint32_t pal[256];
    Data_Metadata meta;
} Data_GetInfo;

typedef struct {
    const void *filepath;   /* UTF-16 on Windows, UTF-8 under Mono */
    void *buffer;
    size_t bufferSize;
} Data_IOData;

typedef struct {
    Data_IOData io;
    uint64_t loadAsFormat;
    int32_t sampleDepthBehavior;
    uint64_t backgroundColor;
    int32_t colorProfileAction;
    void *colorProfile;
    size_t colorProfileSize;
    uint64_t pictureFormat;   /* out */
    int32_t pages;            /* out */
} Data_LoadFromFile;

typedef struct {
    Data_IOData io;
    uint64_t firstPage, pagesNumber, insertAtPos, pictureFormat;
    uint32_t pixelType;
    float xres, yres;
    uint8_t dither, appendToFile, createThumbnail;
    void *formatDetails;
    Data_Metadata meta;
} Data_SaveToFile;

typedef struct { int32_t pageIndex; } Data_SeekToPage;
typedef struct { MemoryPixmap mpx; int32_t x0, y0; } Data_GetRawTile, Data_SetRawTile;
typedef struct {
    MemoryPixmap mpx;
    int32_t srcX, srcY, srcRegWidth, srcRegHeight, scaleType;
    uint8_t proportionally, formatBGR;
} Data_GetTile;
typedef struct { intptr_t width, height, srcRegX, srcRegY, srcRegWidth, srcRegHeight; int32_t scaleType; uint8_t proportionally; } Data_Scale;
typedef struct { int32_t cmd, penSize, x, y, width, height; uint64_t brushColor, penColor; } Data_Painter;
typedef struct { uint32_t pixelType; } Data_ConvertColorspace;
typedef struct { int (GP_CALL *clbFun)(void *); void *clbParam; } Data_SetCallback;
#pragma pack(pop)

typedef struct { int32_t width, height; uint32_t pixelType, ifd; } Page;

typedef struct {
    MemoryPixmap mpx;   /* the held page; scan0 is owned here, stride is positive */
    int (GP_CALL *clbFun)(void *);
    void *clbParam;
    Page *pages;        /* an image loaded from a file: its pages as the file's structure gives them */
    int32_t npages, page;
    uint8_t *file;      /* and the file's bytes, for the pages SeekToPage reads */
    size_t fsize;
    uint64_t format;
} Image;

static uint32_t bpp(uint32_t pt) { return (pt & 0xFF) * ((pt >> 8) & 0xFF); }
static int32_t stride32(int32_t width, uint32_t pt) { return (int32_t)((((int64_t)width * bpp(pt) + 31) >> 5) << 2); }
static int is_indexed(uint32_t pt) { return ((pt >> 24) & 0x3F) == 2; }
static int is_gray(uint32_t pt) { return ((pt >> 24) & 0x3F) == 1; }

/* Palette of a gray type up to 8 bpp: 2^bpp levels from black to white, as 0xAARRGGBB; other types get zeros. */
static void gray_palette(uint32_t pt, uint32_t *pal)
{
    uint32_t n = is_gray(pt) && bpp(pt) <= 8 ? 1u << bpp(pt) : 0, i;
    memset(pal, 0, 256 * sizeof(uint32_t));
    for (i = 0; i < n; i++) {
        uint32_t v = i * 255 / (n - 1);
        pal[i] = 0xFF000000u | v << 16 | v << 8 | v;
    }
}

/* One pixel as 8-bit B, G, R, A. Returns 0 for a type it can't read. */
static int read_px(const MemoryPixmap *m, const uint8_t *row, int32_t x, uint8_t *bgra)
{
    const uint8_t *p;
    uint32_t c;
    switch (m->pixelType) {
    case PT_MONO: case PT_INDEXED_1: c = (row[x >> 3] >> (7 - (x & 7))) & 1; break;
    case PT_INDEXED_4: c = (row[x >> 1] >> ((x & 1) ? 0 : 4)) & 0xF; break;
    case PT_GRAY_8: case PT_INDEXED_8: c = row[x]; break;
    case PT_GRAY_16: bgra[0] = bgra[1] = bgra[2] = row[2 * x + 1]; bgra[3] = 255; return 1;
    case PT_RGB_24: p = row + 3 * x; bgra[0] = p[0]; bgra[1] = p[1]; bgra[2] = p[2]; bgra[3] = 255; return 1;
    case PT_RGBX_32: case PT_RGBA_32:
        p = row + 4 * x; bgra[0] = p[0]; bgra[1] = p[1]; bgra[2] = p[2];
        bgra[3] = m->pixelType == PT_RGBA_32 ? p[3] : 255; return 1;
    case PT_RGB_48: p = row + 6 * x; bgra[0] = p[1]; bgra[1] = p[3]; bgra[2] = p[5]; bgra[3] = 255; return 1;
    case PT_RGBA_64: p = row + 8 * x; bgra[0] = p[1]; bgra[1] = p[3]; bgra[2] = p[5]; bgra[3] = p[7]; return 1;
    case PT_CMYK_32:
        p = row + 4 * x;
        bgra[0] = (uint8_t)((255 - p[2]) * (255 - p[3]) / 255);
        bgra[1] = (uint8_t)((255 - p[1]) * (255 - p[3]) / 255);
        bgra[2] = (uint8_t)((255 - p[0]) * (255 - p[3]) / 255);
        bgra[3] = 255; return 1;
    default: return 0;
    }
    if (is_gray(m->pixelType)) { /* MONO: 1 is white */
        bgra[0] = bgra[1] = bgra[2] = (uint8_t)(m->pixelType == PT_MONO ? c * 255 : c);
        bgra[3] = 255;
    } else { /* indexed: 0xAARRGGBB palette entry */
        bgra[0] = (uint8_t)m->palette[c]; bgra[1] = (uint8_t)(m->palette[c] >> 8);
        bgra[2] = (uint8_t)(m->palette[c] >> 16); bgra[3] = (uint8_t)(m->palette[c] >> 24);
    }
    return 1;
}

/* Writes one pixel given as B, G, R, A. Returns 0 for a type it can't write (the indexed ones). */
static int write_px(uint32_t pt, uint8_t *row, int32_t x, const uint8_t *bgra)
{
    uint8_t *p;
    uint32_t y = (bgra[2] * 299u + bgra[1] * 587u + bgra[0] * 114u) / 1000u;
    uint8_t k;
    switch (pt) {
    case PT_MONO:
        if (y >= 128) row[x >> 3] |= (uint8_t)(0x80 >> (x & 7));
        else row[x >> 3] &= (uint8_t)~(0x80 >> (x & 7));
        return 1;
    case PT_GRAY_8: row[x] = (uint8_t)y; return 1;
    case PT_GRAY_16: row[2 * x] = row[2 * x + 1] = (uint8_t)y; return 1;
    case PT_RGB_24: p = row + 3 * x; p[0] = bgra[0]; p[1] = bgra[1]; p[2] = bgra[2]; return 1;
    case PT_RGBX_32: case PT_RGBA_32:
        p = row + 4 * x; p[0] = bgra[0]; p[1] = bgra[1]; p[2] = bgra[2];
        p[3] = pt == PT_RGBA_32 ? bgra[3] : 255; return 1;
    case PT_RGB_48: case PT_RGBA_64: {
        int n = pt == PT_RGB_48 ? 3 : 4, i;
        for (i = 0; i < n; i++) row[(n * x + i) * 2] = row[(n * x + i) * 2 + 1] = bgra[i];
        return 1;
    }
    case PT_CMYK_32:
        p = row + 4 * x;
        k = (uint8_t)(255 - (bgra[2] > bgra[1] ? (bgra[2] > bgra[0] ? bgra[2] : bgra[0]) : (bgra[1] > bgra[0] ? bgra[1] : bgra[0])));
        p[3] = k;
        p[0] = k == 255 ? 0 : (uint8_t)((255 - bgra[2] - k) * 255 / (255 - k));
        p[1] = k == 255 ? 0 : (uint8_t)((255 - bgra[1] - k) * 255 / (255 - k));
        p[2] = k == 255 ? 0 : (uint8_t)((255 - bgra[0] - k) * 255 / (255 - k));
        return 1;
    default: return 0;
    }
}

/* The whole pixmap in one colour, 0xAARRGGBB in its low 32 bits. Returns 0 for a type write_px can't write. */
static int fill(MemoryPixmap *m, uint64_t c)
{
    uint8_t bgra[4] = { (uint8_t)c, (uint8_t)(c >> 8), (uint8_t)(c >> 16), (uint8_t)(c >> 24) };
    int32_t x, y;
    for (y = 0; y < m->height; y++)
        for (x = 0; x < m->width; x++)
            if (!write_px(m->pixelType, m->scan0 + (size_t)y * m->stride, x, bgra))
                return 0;
    return 1;
}

/* Copies pixel sx of row s to pixel dx of row d, b bits a pixel. */
static void copy_px(uint32_t b, uint8_t *d, int32_t dx, const uint8_t *s, int32_t sx)
{
    size_t db = (size_t)dx * b, sb = (size_t)sx * b;
    if (b >= 8) {
        memcpy(d + db / 8, s + sb / 8, b / 8);
    } else {
        uint32_t m = (1u << b) - 1, shift = 8 - b - db % 8;
        d[db / 8] = (uint8_t)((d[db / 8] & ~(m << shift)) | ((s[sb / 8] >> (8 - b - sb % 8)) & m) << shift);
    }
}

/* rc_Ok when the image holds pixels; a loaded page without them (compressed, GIF) can't be worked on. */
static int held(const Image *img)
{
    return img->mpx.scan0 ? rc_Ok : img->npages ? rc_UnsupportedFeature : rc_ImageDataMissing;
}

/* Frees what LoadFromFile kept: the pages and the file's bytes. */
static void drop_file(Image *img)
{
    free(img->pages);
    free(img->file);
    img->pages = NULL;
    img->file = NULL;
    img->npages = img->page = 0;
}

static int create_from_pixmap(Image *img, const Data_CreateImage *d)
{
    const MemoryPixmap *src = &d->mpx;
    int32_t stride = stride32(src->width, src->pixelType), y;
    uint8_t *px;
    if (src->width <= 0 || src->height <= 0 || bpp(src->pixelType) == 0)
        return rc_InvalidParameter;
    px = calloc((size_t)stride, (size_t)src->height);
    if (!px)
        return rc_OutOfMemory;
    if (src->scan0) {
        /* row y starts at scan0 + y * stride, so a negative stride walks upwards from the last row */
        for (y = 0; y < src->height; y++)
            memcpy(px + (size_t)y * stride, src->scan0 + (intptr_t)y * src->stride, ((size_t)src->width * bpp(src->pixelType) + 7) / 8);
    } else {
        /* a new image filled with the background colour */
        MemoryPixmap m = *src;
        m.stride = stride;
        m.scan0 = px;
        fill(&m, d->backgroundColor);
    }
    free(img->mpx.scan0);
    drop_file(img);
    img->mpx = *src;
    img->mpx.stride = stride;
    img->mpx.scan0 = px;
    if (!is_indexed(src->pixelType))
        gray_palette(src->pixelType, img->mpx.palette);
    return rc_Ok;
}

static int convert_colorspace(Image *img, uint32_t pt)
{
    MemoryPixmap dst = img->mpx;
    int32_t x, y;
    uint8_t bgra[4];
    if (held(img))
        return held(img);
    if (pt == img->mpx.pixelType)
        return rc_Ok;
    if (is_indexed(pt) || bpp(pt) == 0)
        return rc_UnsupportedFeature;
    dst.pixelType = pt;
    dst.stride = stride32(dst.width, pt);
    dst.scan0 = calloc((size_t)dst.stride, (size_t)dst.height);
    if (!dst.scan0)
        return rc_OutOfMemory;
    for (y = 0; y < dst.height; y++)
        for (x = 0; x < dst.width; x++)
            if (!read_px(&img->mpx, img->mpx.scan0 + (size_t)y * img->mpx.stride, x, bgra)
                || !write_px(pt, dst.scan0 + (size_t)y * dst.stride, x, bgra)) {
                free(dst.scan0);
                return rc_UnsupportedFeature;
            }
    gray_palette(pt, dst.palette);
    free(img->mpx.scan0);
    img->mpx = dst;
    return rc_Ok;
}

/* Copies the region at (x0, y0) of the tile's size into the tile buffer; the tile's pixel type must be the image's. */
static int get_raw_tile(const Image *img, Data_GetRawTile *d)
{
    MemoryPixmap *t = &d->mpx;
    uint32_t b = bpp(img->mpx.pixelType);
    int32_t y;
    if (held(img))
        return held(img);
    if (!t->scan0 || t->pixelType != img->mpx.pixelType || d->x0 < 0 || d->y0 < 0
        || d->x0 + t->width > img->mpx.width || d->y0 + t->height > img->mpx.height
        || ((int64_t)d->x0 * b) % 8 != 0)
        return rc_InvalidParameter;
    for (y = 0; y < t->height; y++)
        memcpy(t->scan0 + (intptr_t)y * t->stride,
               img->mpx.scan0 + (size_t)(d->y0 + y) * img->mpx.stride + (size_t)d->x0 * b / 8,
               ((size_t)t->width * b + 7) / 8);
    memcpy(t->palette, img->mpx.palette, sizeof t->palette);
    return rc_Ok;
}

/* The source region (-1: to the edge) scaled, nearest pixel, into the tile's size and pixel type. */
static int get_tile(const Image *img, Data_GetTile *d)
{
    MemoryPixmap *t = &d->mpx;
    int64_t w = d->srcRegWidth < 0 ? img->mpx.width - d->srcX : d->srcRegWidth;
    int64_t h = d->srcRegHeight < 0 ? img->mpx.height - d->srcY : d->srcRegHeight;
    int32_t x, y, sx, sy;
    uint8_t bgra[4];
    if (held(img))
        return held(img);
    if (!t->scan0 || t->width <= 0 || t->height <= 0)
        return rc_InvalidParameter;
    for (y = 0; y < t->height; y++)
        for (x = 0; x < t->width; x++) {
            sx = d->srcX + (int32_t)((2 * (int64_t)x + 1) * w / (2 * t->width));
            sy = d->srcY + (int32_t)((2 * (int64_t)y + 1) * h / (2 * t->height));
            if (sx >= 0 && sy >= 0 && sx < img->mpx.width && sy < img->mpx.height
                && (!read_px(&img->mpx, img->mpx.scan0 + (size_t)sy * img->mpx.stride, sx, bgra)
                    || !write_px(t->pixelType, t->scan0 + (intptr_t)y * t->stride, x, bgra)))
                return rc_UnsupportedFeature;
        }
    return rc_Ok;
}

/* Writes the tile (of the image's pixel type) at (x0, y0), clipped to the image; stride -1 is GetLineBytes' row length. */
static int set_raw_tile(Image *img, const Data_SetRawTile *d)
{
    const MemoryPixmap *t = &d->mpx;
    int32_t stride = t->stride == -1 ? stride32(t->width, t->pixelType) : t->stride, x, y;
    if (held(img))
        return held(img);
    if (!t->scan0 || t->pixelType != img->mpx.pixelType)
        return rc_InvalidParameter;
    for (y = 0; y < t->height; y++)
        for (x = 0; x < t->width; x++)
            if (d->x0 + x >= 0 && d->y0 + y >= 0 && d->x0 + x < img->mpx.width && d->y0 + y < img->mpx.height)
                copy_px(bpp(t->pixelType), img->mpx.scan0 + (size_t)(d->y0 + y) * img->mpx.stride, d->x0 + x,
                        t->scan0 + (intptr_t)y * stride, x);
    return rc_Ok;
}

/* The held pixmap resized to width x height, nearest pixel. */
static int scale(Image *img, const Data_Scale *d)
{
    MemoryPixmap dst = img->mpx;
    int32_t x, y;
    if (held(img))
        return held(img);
    if (d->width <= 0 || d->height <= 0 || d->width > INT32_MAX || d->height > INT32_MAX)
        return rc_InvalidParameter;
    dst.width = (int32_t)d->width;
    dst.height = (int32_t)d->height;
    dst.stride = stride32(dst.width, dst.pixelType);
    dst.scan0 = calloc((size_t)dst.stride, (size_t)dst.height);
    if (!dst.scan0)
        return rc_OutOfMemory;
    for (y = 0; y < dst.height; y++)
        for (x = 0; x < dst.width; x++)
            copy_px(bpp(dst.pixelType), dst.scan0 + (size_t)y * dst.stride, x,
                    img->mpx.scan0 + (size_t)((2 * (int64_t)y + 1) * img->mpx.height / (2 * dst.height)) * img->mpx.stride,
                    (int32_t)((2 * (int64_t)x + 1) * img->mpx.width / (2 * dst.width)));
    free(img->mpx.scan0);
    img->mpx = dst;
    return rc_Ok;
}

/* Unsigned little- or big-endian value of n bytes (n <= 4) at off; *ok is cleared past the end. */
static uint32_t rd(const uint8_t *b, size_t size, size_t off, int n, int be, int *ok)
{
    uint32_t v = 0;
    int i;
    if (off > size || size - off < (size_t)n) { *ok = 0; return 0; }
    for (i = 0; i < n; i++)
        v |= (uint32_t)b[off + (be ? n - 1 - i : i)] << (8 * i);
    return v;
}

/* Writes a value of n bytes (n <= 4) at off, little- or big-endian. */
static void wr(uint8_t *b, size_t off, uint32_t v, int n, int be)
{
    int i;
    for (i = 0; i < n; i++)
        b[off + (be ? n - 1 - i : i)] = (uint8_t)(v >> (8 * i));
}

static int add_page(Image *img, uint32_t ifd, int32_t width, int32_t height, uint32_t pt)
{
    Page *p = realloc(img->pages, ((size_t)img->npages + 1) * sizeof *p);
    if (!p)
        return 0;
    img->pages = p;
    p[img->npages].ifd = ifd;
    p[img->npages].width = width;
    p[img->npages].height = height;
    p[img->npages++].pixelType = pt;
    return 1;
}

/* PixelType of a TIFF page: the colour model of its photometric (0x80 with an extra sample), 1,
 * samples a pixel, bits a sample. */
static uint32_t tiff_pixel_type(uint32_t photometric, uint32_t spp, uint32_t bps)
{
    static const uint8_t model[] = { 1, 1, 3, 2, 0, 5, 6 }, channels[] = { 1, 1, 3, 1, 0, 4, 3 };
    if (photometric > 6 || !model[photometric] || spp < channels[photometric] || spp > 255 || bps > 255)
        return PT_Unknown;
    return (uint32_t)(model[photometric] | (spp > channels[photometric] ? 0x80 : 0)) << 24 | 1u << 16 | spp << 8 | bps;
}

/* What an image directory says of its page; strips: where the StripOffsets values lie, slen bytes each. */
typedef struct { uint32_t width, height, bps, compression, photometric, spp, rps, planar, nstrips, next; size_t strips; int slen; } Ifd;

static int read_ifd(const uint8_t *b, size_t size, int be, size_t ifd, Ifd *f)
{
    int ok = 1;
    uint32_t n = rd(b, size, ifd, 2, be, &ok), i;
    memset(f, 0, sizeof *f);
    f->spp = f->bps = f->photometric = f->compression = f->planar = 1;
    f->rps = UINT32_MAX;
    for (i = 0; i < n && ok; i++) {
        /* the entry's first value, SHORT or LONG: in place when it fits in 4 bytes, else at its offset */
        size_t e = ifd + 2 + (size_t)i * 12;
        int len = rd(b, size, e + 2, 2, be, &ok) == 3 ? 2 : 4;
        uint32_t count = rd(b, size, e + 4, 4, be, &ok);
        size_t at = (uint64_t)count * len <= 4 ? e + 8 : rd(b, size, e + 8, 4, be, &ok);
        uint32_t v = rd(b, size, at, len, be, &ok);
        switch (rd(b, size, e, 2, be, &ok)) {
        case 256: f->width = v; break;
        case 257: f->height = v; break;
        case 258: f->bps = v; break;
        case 259: f->compression = v; break;
        case 262: f->photometric = v; break;
        case 273: f->strips = at; f->nstrips = count; f->slen = len; break;
        case 277: f->spp = v; break;
        case 278: f->rps = v; break;
        case 284: f->planar = v; break;
        }
    }
    f->next = rd(b, size, ifd + 2 + (size_t)n * 12, 4, be, &ok);
    return ok;
}

/* Each image directory of the chain is a page. */
static int read_tiff(Image *img, const uint8_t *b, size_t size)
{
    int be = b[0] == 'M', ok = 1;
    uint32_t ifd = rd(b, size, 4, 4, be, &ok);
    Ifd f;
    while (ifd && ok) {
        ok = read_ifd(b, size, be, ifd, &f);
        /* a chain that loops would never end: a page takes at least one entry's bytes */
        if (!ok || f.width == 0 || f.height == 0 || (size_t)img->npages * 18 > size)
            return rc_BadData;
        if (!add_page(img, ifd, (int32_t)f.width, (int32_t)f.height, tiff_pixel_type(f.photometric, f.spp, f.bps)))
            return rc_OutOfMemory;
        ifd = f.next;
    }
    img->format = PF_TIFF;
    return ok ? rc_Ok : rc_BadData;
}

/* Holds the current page's pixels when it is an uncompressed TIFF page, 1-bit or 8-bit grey, RGB or RGBA
 * (held as BGR(A), white-is-zero inverted); any other page holds none. */
static int read_page(Image *img)
{
    const uint8_t *b = img->file;
    uint32_t pt = img->pages[img->page].pixelType, spp = (pt >> 8) & 0xFF, rb, x, y;
    int be = b[0] == 'M', ok = 1;
    size_t off;
    Ifd f;
    free(img->mpx.scan0);
    memset(&img->mpx, 0, sizeof img->mpx);
    if (img->format != PF_TIFF || !read_ifd(b, img->fsize, be, img->pages[img->page].ifd, &f) || f.compression != 1
        || f.planar != 1 || !f.rps || (pt != PT_MONO && pt != PT_GRAY_8 && pt != PT_RGB_24 && pt != PT_RGBA_32))
        return rc_Ok;
    rb = (uint32_t)(((uint64_t)f.width * bpp(pt) + 7) / 8);
    img->mpx.stride = stride32((int32_t)f.width, pt);
    if (!(img->mpx.scan0 = calloc((size_t)img->mpx.stride, f.height)))
        return rc_OutOfMemory;
    for (y = 0; y < f.height; y++) {
        uint8_t *r = img->mpx.scan0 + (size_t)y * img->mpx.stride, t;
        off = y / f.rps < f.nstrips ? rd(b, img->fsize, f.strips + (size_t)(y / f.rps) * f.slen, f.slen, be, &ok)
                                      + (size_t)(y % f.rps) * rb : img->fsize;
        if (!ok || off > img->fsize || img->fsize - off < rb) {
            free(img->mpx.scan0);
            memset(&img->mpx, 0, sizeof img->mpx);
            return rc_BadData;
        }
        memcpy(r, b + off, rb);
        for (x = 0; f.photometric == 0 && x < rb; x++)
            r[x] = (uint8_t)~r[x];
        for (x = 0; f.photometric == 2 && x < f.width; x++) {
            t = r[x * spp];
            r[x * spp] = r[x * spp + 2];
            r[x * spp + 2] = t;
        }
    }
    img->mpx.width = (int32_t)f.width;
    img->mpx.height = (int32_t)f.height;
    img->mpx.pixelType = pt;
    gray_palette(pt, img->mpx.palette);
    return rc_Ok;
}

/* Each image descriptor is a frame of the logical screen; blocks are skipped by their lengths. */
static int read_gif(Image *img, const uint8_t *b, size_t size)
{
    int ok = 1;
    int32_t width = (int32_t)rd(b, size, 6, 2, 0, &ok), height = (int32_t)rd(b, size, 8, 2, 0, &ok);
    uint32_t bits = (b[10] & 7) + 1;
    size_t p = 13 + (b[10] & 0x80 ? 3u << bits : 0);
    while (p < size && b[p] != 0x3B) {
        if (b[p] == 0x2C && p + 10 < size) {
            uint8_t f = b[p + 9];
            if (!add_page(img, 0, width, height, PT_INDEXED_1 - 1 + (f & 0x80 ? (f & 7) + 1u : bits)))
                return rc_OutOfMemory;
            p += 10 + (f & 0x80 ? 3u << ((f & 7) + 1) : 0) + 1;   /* descriptor, local colour table, LZW code size */
        } else if (b[p] == 0x21)
            p += 2;   /* extension introducer and label */
        else
            return rc_BadData;
        while (p < size && b[p])   /* data sub-blocks up to the terminator */
            p += b[p] + 1u;
        p++;
    }
    img->format = PF_GIF;
    return img->npages ? rc_Ok : rc_BadData;
}

/* Opens a path in the host's form (backslash-separated) for reading or writing. */
static FILE *open_path(const void *filepath, int write)
{
#if defined(_WIN32)
    return _wfopen(filepath, write ? L"wb" : L"rb");
#else
    char *path = malloc(strlen(filepath) + 1), *c;
    FILE *f = NULL;
    if (path) {
        for (c = strcpy(path, filepath); *c; c++)
            if (*c == '\\')
                *c = '/';
        f = fopen(path, write ? "wb" : "rb");
    }
    free(path);
    return f;
#endif
}

/* The whole file in a new buffer; NULL with *rc saying why it can't be read. */
static uint8_t *read_file(const void *filepath, size_t *size, int *rc)
{
    FILE *f = open_path(filepath, 0);
    uint8_t *b = NULL;
    long n = 0;
    if (!f) {
        *rc = rc_FileNotFound;
        return NULL;
    }
    if (fseek(f, 0, SEEK_END) || (n = ftell(f)) < 0 || fseek(f, 0, SEEK_SET))
        *rc = rc_FileLoadingFailed;
    else
        *rc = !(b = malloc((size_t)n + 1)) ? rc_OutOfMemory : fread(b, 1, (size_t)n, f) == (size_t)n ? rc_Ok : rc_FileLoadingFailed;
    fclose(f);
    if (*rc != rc_Ok) {
        free(b);
        return NULL;
    }
    *size = (size_t)n;
    return b;
}

static int load_from_file(Image *img, Data_LoadFromFile *d)
{
    size_t size;
    uint8_t *b;
    int rc;
    if (!d->io.filepath)
        return rc_UnsupportedFeature;   /* loading from memory */
    b = read_file(d->io.filepath, &size, &rc);
    drop_file(img);
    if (!b)
        return rc;
    rc = size >= 8 && (!memcmp(b, "II*\0", 4) || !memcmp(b, "MM\0*", 4)) ? read_tiff(img, b, size)
       : size >= 13 && !memcmp(b, "GIF8", 4) ? read_gif(img, b, size) : rc_FileFormatNotSupported;
    img->file = b;
    img->fsize = size;
    if (rc == rc_Ok)
        rc = read_page(img);
    if (rc != rc_Ok) {
        drop_file(img);
        return rc;
    }
    d->pictureFormat = img->format;
    d->pages = img->npages;
    return rc_Ok;
}

/* The held pixmap as one uncompressed TIFF page in the pixel type asked: one strip of rows as write_px writes
 * them, RGB samples in R, G, B order. With appendToFile the page goes at the end of the file's chain. */
static int save_to_file(Image *img, const Data_SaveToFile *d)
{
    static const uint16_t tags[] = { 256, 257, 258, 259, 262, 273, 277, 278, 279, 282, 283, 296, 338 };
    static const uint16_t types[] = { 4, 4, 3, 3, 3, 4, 3, 4, 4, 5, 5, 3, 3 };
    uint32_t pt = d->pixelType, spp = (pt >> 8) & 0xFF, bps = pt & 0xFF, model = (pt >> 24) & 0x3F, extra = (pt >> 24) & 0xC0;
    uint32_t w = (uint32_t)img->mpx.width, h = (uint32_t)img->mpx.height, rb = (uint32_t)(((uint64_t)w * bpp(pt) + 7) / 8);
    uint32_t n = extra ? 13 : 12, x, y, i, next;
    size_t size = 8, link = 4, ifd, ext, data, total;
    uint8_t *b = NULL, *nb, bgra[4];
    int be, ok = 1, rc = held(img);
    FILE *f;
    if (rc)
        return rc;
    if (d->pictureFormat != PF_TIFF || !d->io.filepath)
        return rc_UnsupportedFeature;
    rc = rc_FileNotFound;
    if (d->appendToFile)
        b = read_file(d->io.filepath, &size, &rc);
    if (!b && rc != rc_FileNotFound)
        return rc;
    if (!b && (b = malloc(8)) != NULL)
        memcpy(b, "II*\0\0\0\0\0", 8);
    if (!b)
        return rc_OutOfMemory;
    be = b[0] == 'M';
    /* link: where the last directory's next-offset lies (the header's first-offset in a new file) */
    for (next = rd(b, size, 4, 4, be, &ok), i = 0; next && ok && i++ * 18 <= size; next = rd(b, size, link, 4, be, &ok))
        link = next + 2 + (size_t)rd(b, size, next, 2, be, &ok) * 12;
    ifd = (size + 1) & ~(size_t)1;   /* a directory starts on a word boundary */
    ext = ifd + 2 + n * 12 + 4;      /* BitsPerSample's values, XResolution, YResolution */
    data = ext + 24;
    total = data + (size_t)rb * h;
    if (size < 8 || (memcmp(b, "II*\0", 4) && memcmp(b, "MM\0*", 4)) || !ok || next) {
        free(b);
        return rc_BadData;
    }
    if (!(nb = realloc(b, total))) {
        free(b);
        return rc_OutOfMemory;
    }
    b = nb;
    memset(b + size, 0, total - size);
    for (y = 0; y < h; y++) {
        uint8_t *r = b + data + (size_t)y * rb, t[2], *p;
        for (x = 0; x < w; x++)
            if (!read_px(&img->mpx, img->mpx.scan0 + (size_t)y * img->mpx.stride, x, bgra) || !write_px(pt, r, x, bgra)) {
                free(b);
                return rc_UnsupportedFeature;
            }
        for (x = 0; model == 3 && x < w; x++) {
            p = r + (size_t)x * spp * (bps / 8);
            memcpy(t, p, bps / 8);
            memcpy(p, p + 2 * (bps / 8), bps / 8);
            memcpy(p + 2 * (bps / 8), t, bps / 8);
        }
    }
    {
        uint32_t v[] = { w, h, spp > 1 ? (uint32_t)ext : bps, 1, model == 3 ? 2 : model, (uint32_t)data, spp, h, rb * h,
                         (uint32_t)ext + 8, (uint32_t)ext + 16, 2, extra == 0x80 ? 2 : 0 };
        wr(b, ifd, n, 2, be);
        for (i = 0; i < n; i++) {
            size_t e = ifd + 2 + (size_t)i * 12;
            wr(b, e, tags[i], 2, be);
            wr(b, e + 2, types[i], 2, be);
            wr(b, e + 4, i == 2 ? spp : 1, 4, be);
            wr(b, e + 8, v[i], types[i] == 3 && (i != 2 || spp == 1) ? 2 : 4, be);
        }
    }
    for (i = 0; spp > 1 && i < spp; i++)
        wr(b, ext + 2 * i, bps, 2, be);
    wr(b, ext + 8, (uint32_t)((d->xres > 0 ? d->xres : 72) * 100 + 0.5f), 4, be);
    wr(b, ext + 12, 100, 4, be);
    wr(b, ext + 16, (uint32_t)((d->yres > 0 ? d->yres : 72) * 100 + 0.5f), 4, be);
    wr(b, ext + 20, 100, 4, be);
    wr(b, link, (uint32_t)ifd, 4, be);
    f = open_path(d->io.filepath, 1);
    rc = f && fwrite(b, 1, total, f) == total ? rc_Ok : rc_FileIOError;
    if (f && fclose(f))
        rc = rc_FileIOError;
    free(b);
    return rc;
}

GP_API void *GP_CALL CreateImage(void)
{
    return calloc(1, sizeof(Image));
}

GP_API int GP_CALL ProcessImage(void *image, int taskid, void *taskData)
{
    Image *img = image;
    if (!img)
        return rc_InvalidParameter;
    switch (taskid) {
    case DestroyImage:
        free(img->mpx.scan0);
        drop_file(img);
        free(img);
        return rc_Ok;
    case GetInfo: {
        Data_GetInfo *d = taskData;
        if (!d) return rc_InvalidParameter;
        if (img->npages && !img->mpx.scan0) {
            const Page *p = &img->pages[img->page];
            d->pageIdx = img->page;
            d->width = p->width;
            d->height = p->height;
            d->pages = img->npages;
            d->pictureFormat = img->format;
            d->pixelType = p->pixelType;
            d->isEmpty = 0;
            memset(d->pal, 0, sizeof d->pal);
            return rc_Ok;
        }
        d->pageIdx = img->page;
        d->width = img->mpx.width;
        d->height = img->mpx.height;
        d->pages = img->npages ? img->npages : img->mpx.scan0 ? 1 : 0;
        if (img->npages)
            d->pictureFormat = img->format;
        d->pixelType = img->mpx.pixelType;
        d->isEmpty = img->mpx.scan0 ? 0 : 1;
        memcpy(d->pal, img->mpx.palette, sizeof d->pal);
        return rc_Ok;
    }
    case CreateFromMemoryPixmap:
        return taskData ? create_from_pixmap(img, taskData) : rc_InvalidParameter;
    case LoadFromFile:
        return taskData ? load_from_file(img, taskData) : rc_InvalidParameter;
    case SeekToPage: {
        int32_t i = taskData ? ((Data_SeekToPage *)taskData)->pageIndex : -1;
        if (!img->npages) return rc_UnsupportedFeature;
        if (i < 0 || i >= img->npages) return rc_InvalidParameter;
        img->page = i;
        return read_page(img);
    }
    case SaveToFile:
        return taskData ? save_to_file(img, taskData) : rc_InvalidParameter;
    case GetRawTile:
        return taskData ? get_raw_tile(img, taskData) : rc_InvalidParameter;
    case GetTile:
        return taskData ? get_tile(img, taskData) : rc_InvalidParameter;
    case SetRawTile:
        return taskData ? set_raw_tile(img, taskData) : rc_InvalidParameter;
    case Scale:
        return taskData ? scale(img, taskData) : rc_InvalidParameter;
    case Painter: {
        Data_Painter *d = taskData;
        if (!d) return rc_InvalidParameter;
        if (held(img)) return held(img);
        return d->cmd != 0 ? rc_UnsupportedFeature : fill(&img->mpx, d->brushColor) ? rc_Ok : rc_UnsupportedFeature;
    }
    case ConvertColorspace:
        return taskData ? convert_colorspace(img, ((Data_ConvertColorspace *)taskData)->pixelType) : rc_InvalidParameter;
    case SetCallback: {
        Data_SetCallback *d = taskData;
        if (!d) return rc_InvalidParameter;
        img->clbFun = d->clbFun;
        img->clbParam = d->clbParam;
        return rc_Ok;
    }
    default:
        return rc_UnsupportedFeature;
    }
}
