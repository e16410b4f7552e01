/*
 * GPEngine stand-in: a plain replacement for the native image engine GP-x86.dll / GP-x64.dll that
 * GPInterfaceNET calls (exports CreateImage and ProcessImage). The real engine is the maker's own
 * library and can't be had. This one decodes and encodes no image format: it holds the pixmap
 * handed to CreateFromMemoryPixmap and answers GetInfo, GetRawTile, ConvertColorspace,
 * SetCallback and DestroyImage from it. LoadFromFile reads a file's structure only: a TIFF's chain
 * of image directories (a page each: width, height, samples, bits per sample, photometric) or a
 * GIF's logical screen and image descriptors (a frame each, the screen's size, indexed); GetInfo
 * and SeekToPage answer from that, and the pixel tasks answer rc_UnsupportedFeature for such an
 * image. The path comes in the host's form (backslash-separated), as the managed side takes it
 * under MONO_IOMAP. Every other task gets rc_UnsupportedFeature.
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
       rc_FileNotFound = 1179534916, rc_FileLoadingFailed = 1179403873, rc_FileFormatNotSupported = 1179012691 };

/* GPInterface.TaskId */
enum { DestroyImage = 0, GetInfo = 1, CreateFromMemoryPixmap = 8, LoadFromFile = 9, SeekToPage = 10, GetRawTile = 12,
       ConvertColorspace = 15, SetCallback = 24 };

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

typedef struct { int32_t pageIndex; } Data_SeekToPage;
typedef struct { MemoryPixmap mpx; int32_t x0, y0; } Data_GetRawTile;
typedef struct { uint32_t pixelType; } Data_ConvertColorspace;
typedef struct { int (GP_CALL *clbFun)(void *); void *clbParam; } Data_SetCallback;
#pragma pack(pop)

typedef struct { int32_t width, height; uint32_t pixelType; } Page;

typedef struct {
    MemoryPixmap mpx;   /* the held page; scan0 is owned here, stride is positive */
    int (GP_CALL *clbFun)(void *);
    void *clbParam;
    Page *pages;        /* an image loaded from a file: its pages as the file's structure gives them */
    int32_t npages, page;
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
        /* a new image filled with the background colour (0xAARRGGBB in its low 32 bits) */
        uint8_t bgra[4] = { (uint8_t)d->backgroundColor, (uint8_t)(d->backgroundColor >> 8),
                            (uint8_t)(d->backgroundColor >> 16), (uint8_t)(d->backgroundColor >> 24) };
        int32_t x;
        for (y = 0; y < src->height; y++)
            for (x = 0; x < src->width; x++)
                write_px(src->pixelType, px + (size_t)y * stride, x, bgra);
    }
    free(img->mpx.scan0);
    free(img->pages);
    img->pages = NULL;
    img->npages = img->page = 0;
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
    if (img->npages)
        return rc_UnsupportedFeature;
    if (!img->mpx.scan0)
        return rc_ImageDataMissing;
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
    if (img->npages)
        return rc_UnsupportedFeature;
    if (!img->mpx.scan0)
        return rc_ImageDataMissing;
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

static int add_page(Image *img, int32_t width, int32_t height, uint32_t pt)
{
    Page *p = realloc(img->pages, ((size_t)img->npages + 1) * sizeof *p);
    if (!p)
        return 0;
    img->pages = p;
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

/* Each image directory of the chain is a page. */
static int read_tiff(Image *img, const uint8_t *b, size_t size)
{
    int be = b[0] == 'M', ok = 1;
    uint32_t ifd = rd(b, size, 4, 4, be, &ok);
    while (ifd && ok) {
        uint32_t n = rd(b, size, ifd, 2, be, &ok), i, width = 0, height = 0, spp = 1, bps = 1, photometric = 1;
        for (i = 0; i < n && ok; i++) {
            /* the entry's first value, SHORT or LONG: in place when it fits in 4 bytes, else at its offset */
            size_t e = ifd + 2 + (size_t)i * 12;
            int len = rd(b, size, e + 2, 2, be, &ok) == 3 ? 2 : 4;
            uint32_t count = rd(b, size, e + 4, 4, be, &ok);
            uint32_t v = rd(b, size, (uint64_t)count * len <= 4 ? e + 8 : rd(b, size, e + 8, 4, be, &ok), len, be, &ok);
            switch (rd(b, size, e, 2, be, &ok)) {
            case 256: width = v; break;
            case 257: height = v; break;
            case 258: bps = v; break;
            case 262: photometric = v; break;
            case 277: spp = v; break;
            }
        }
        /* a chain that loops would never end: a page takes at least one entry's bytes */
        if (!ok || width == 0 || height == 0 || (size_t)img->npages * 18 > size)
            return rc_BadData;
        if (!add_page(img, (int32_t)width, (int32_t)height, tiff_pixel_type(photometric, spp, bps)))
            return rc_OutOfMemory;
        ifd = rd(b, size, ifd + 2 + (size_t)n * 12, 4, be, &ok);
    }
    img->format = PF_TIFF;
    return ok ? rc_Ok : rc_BadData;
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
            if (!add_page(img, width, height, PT_INDEXED_1 - 1 + (f & 0x80 ? (f & 7) + 1u : bits)))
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

static int load_from_file(Image *img, Data_LoadFromFile *d)
{
    FILE *f;
    uint8_t *b;
    long size;
    int rc;
    if (!d->io.filepath)
        return rc_UnsupportedFeature;   /* loading from memory */
#if defined(_WIN32)
    f = _wfopen(d->io.filepath, L"rb");
#else
    {
        char *path = malloc(strlen(d->io.filepath) + 1), *c;
        if (!path)
            return rc_OutOfMemory;
        for (c = strcpy(path, d->io.filepath); *c; c++)
            if (*c == '\\')
                *c = '/';
        f = fopen(path, "rb");
        free(path);
    }
#endif
    if (!f)
        return rc_FileNotFound;
    if (fseek(f, 0, SEEK_END) || (size = ftell(f)) < 0 || fseek(f, 0, SEEK_SET)) {
        fclose(f);
        return rc_FileLoadingFailed;
    }
    b = malloc((size_t)size + 1);
    rc = !b ? rc_OutOfMemory : fread(b, 1, (size_t)size, f) == (size_t)size ? rc_Ok : rc_FileLoadingFailed;
    fclose(f);
    free(img->pages);
    img->pages = NULL;
    img->npages = img->page = 0;
    if (rc == rc_Ok)
        rc = size >= 8 && (!memcmp(b, "II*\0", 4) || !memcmp(b, "MM\0*", 4)) ? read_tiff(img, b, (size_t)size)
           : size >= 13 && !memcmp(b, "GIF8", 4) ? read_gif(img, b, (size_t)size) : rc_FileFormatNotSupported;
    free(b);
    if (rc != rc_Ok) {
        free(img->pages);
        img->pages = NULL;
        img->npages = 0;
        return rc;
    }
    free(img->mpx.scan0);
    memset(&img->mpx, 0, sizeof img->mpx);
    d->pictureFormat = img->format;
    d->pages = img->npages;
    return rc_Ok;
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
        free(img->pages);
        free(img);
        return rc_Ok;
    case GetInfo: {
        Data_GetInfo *d = taskData;
        if (!d) return rc_InvalidParameter;
        if (img->npages) {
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
        d->pageIdx = 0;
        d->width = img->mpx.width;
        d->height = img->mpx.height;
        d->pages = img->mpx.scan0 ? 1 : 0;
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
        return rc_Ok;
    }
    case GetRawTile:
        return taskData ? get_raw_tile(img, taskData) : rc_InvalidParameter;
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
