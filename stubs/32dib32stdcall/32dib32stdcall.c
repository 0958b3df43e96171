/*
 * Stand-in for 32dib32stdcall.dll, the Windows DLL that Form1's Declare lines name and that
 * can't be had here: a small working replacement of the functions Form1 calls, built as
 * lib32dib32stdcall.so, which Mono loads for that DLL from the executable's folder.
 *
 * A handle points to a 32 bpp DIB (blue, green, red, alpha a pixel, rows with no padding,
 * the bottom row first); x and y count from the top left. A width or height of 0 reaches to
 * the bitmap's edge, and every rectangle is clipped to its bitmap. Booleans are ints.
 * Text goes through Pango with cairo, and b32DrawDC through libgdiplus, Mono's GDI+.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <math.h>
#include <pango/pangocairo.h>

typedef struct {
    int width, height, bpp;
    unsigned char *bits;
} B32;

/* libgdiplus ships no header: the few functions used here, with GDI+'s own signatures. */
int GdipCreateFromHDC(void *hdc, void **graphics);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, unsigned char *scan0, void **bitmap);
int GdipDrawImageRectRectI(void *graphics, void *image, int dstx, int dsty, int dstwidth, int dstheight,
                           int srcx, int srcy, int srcwidth, int srcheight, int srcUnit,
                           void *imageAttributes, void *callback, void *callbackData);
int GdipDisposeImage(void *image);
int GdipDeleteGraphics(void *graphics);
#define PixelFormat32bppRGB 0x22009
#define UnitPixel 2

static PangoFontDescription *font;
static int fontUnderline, fontStrikeOut;

static unsigned char *pixel(const B32 *b, int x, int y)
{
    return b->bits + ((size_t)(b->height - 1 - y) * b->width + x) * 4;
}

/* Clips the rect at (*x, *y) of *w x *h to the bitmap; returns 0 when nothing is left. */
static int clip(const B32 *b, int *x, int *y, int *w, int *h)
{
    if (*w == 0) *w = b->width - *x;
    if (*h == 0) *h = b->height - *y;
    if (*x < 0) { *w += *x; *x = 0; }
    if (*y < 0) { *h += *y; *y = 0; }
    if (*w > b->width - *x) *w = b->width - *x;
    if (*h > b->height - *y) *h = b->height - *y;
    return *w > 0 && *h > 0;
}

/* Clips a copy of the source rect to src and, placed at (*xDst, *yDst), to dst. */
static int clip2(const B32 *dst, int *xDst, int *yDst, const B32 *src, int *xSrc, int *ySrc, int *w, int *h)
{
    int x = *xDst, y = *yDst;
    if (!clip(src, xSrc, ySrc, w, h) || !clip(dst, xDst, yDst, w, h)) return 0;
    *xSrc += *xDst - x;
    *ySrc += *yDst - y;
    return 1;
}

/* Lays the colour over the pixel, weighted by a of 255. */
static void blend(unsigned char *d, int blue, int green, int red, int a)
{
    d[0] = (blue * a + d[0] * (255 - a) + 127) / 255;
    d[1] = (green * a + d[1] * (255 - a) + 127) / 255;
    d[2] = (red * a + d[2] * (255 - a) + 127) / 255;
    d[3] = a + (d[3] * (255 - a) + 127) / 255;
}

void *b32New(int width, int height)
{
    B32 *b;
    if (width <= 0 || height <= 0) return NULL;
    b = malloc(sizeof *b);
    b->width = width;
    b->height = height;
    b->bpp = 32;
    b->bits = calloc((size_t)width * height, 4);
    return b;
}

int b32Delete(B32 *b)
{
    if (!b) return 0;
    free(b->bits);
    free(b);
    return 1;
}

int b32GetWidth(B32 *b) { return b ? b->width : 0; }
int b32GetHeight(B32 *b) { return b ? b->height : 0; }
int b32GetBPP(B32 *b) { return b ? b->bpp : 0; }
void *b32GetBits(B32 *b) { return b ? b->bits : NULL; }

static unsigned le(const unsigned char *p, int n)
{
    unsigned v = 0;
    while (n--) v = v << 8 | p[n];
    return v;
}

/* Reads an uncompressed 24 or 32 bpp BMP file and keeps the rect at (x, y). */
void *b32Load(const char *filename, int x, int y, int width, int height)
{
    FILE *f = fopen(filename, "rb");
    unsigned char head[54], *data;
    B32 file = {0}, *b = NULL;
    int bytes, stride, topDown, r, c;
    if (!f) return NULL;
    if (fread(head, 1, 54, f) != 54 || memcmp(head, "BM", 2) != 0) { fclose(f); return NULL; }
    file.width = (int)le(head + 18, 4);
    /* A negative height in the file means its rows run from the top. */
    topDown = (int)le(head + 22, 4) < 0;
    file.height = abs((int)le(head + 22, 4));
    bytes = (int)le(head + 28, 2) / 8;
    stride = (file.width * bytes + 3) & ~3;
    if ((bytes != 3 && bytes != 4) || le(head + 30, 4) != 0 || !clip(&file, &x, &y, &width, &height)) {
        fclose(f);
        return NULL;
    }
    data = malloc((size_t)stride * file.height);
    fseek(f, le(head + 10, 4), SEEK_SET);
    if (fread(data, stride, file.height, f) == (size_t)file.height) {
        b = b32New(width, height);
        for (r = 0; r < height; r++) {
            int row = topDown ? y + r : file.height - 1 - (y + r);
            const unsigned char *s = data + (size_t)row * stride + (size_t)x * bytes;
            for (c = 0; c < width; c++, s += bytes) {
                unsigned char *d = pixel(b, c, r);
                memcpy(d, s, 3);
                d[3] = bytes == 4 ? s[3] : 255;
            }
        }
    }
    free(data);
    fclose(f);
    return b;
}

int b32DrawColor(B32 *b, unsigned char alpha, unsigned char red, unsigned char green, unsigned char blue,
                 int x, int y, int width, int height)
{
    int r, c;
    if (!b || !clip(b, &x, &y, &width, &height)) return 0;
    for (r = y; r < y + height; r++)
        for (c = x; c < x + width; c++) {
            unsigned char *d = pixel(b, c, r);
            d[0] = blue;
            d[1] = green;
            d[2] = red;
            d[3] = alpha;
        }
    return 1;
}

/* One channel of the colour of hue h (in sixths of a turn), brightness v and chroma c. */
static unsigned char hsv(float n, float h, float v, float c)
{
    float k = fmodf(n + h, 6);
    return (unsigned char)(v - c * fmaxf(0, fminf(fminf(k, 4 - k), 1)) + 0.5f);
}

/* Turns each pixel's hue by hue degrees, keeping its saturation, brightness and alpha. */
int b32Hue(B32 *b, int hue, int x, int y, int width, int height)
{
    int r, c;
    if (!b || !clip(b, &x, &y, &width, &height)) return 0;
    for (r = y; r < y + height; r++)
        for (c = x; c < x + width; c++) {
            unsigned char *d = pixel(b, c, r);
            float bl = d[0], g = d[1], rd = d[2];
            float v = fmaxf(rd, fmaxf(g, bl)), chroma = v - fminf(rd, fminf(g, bl)), h;
            if (chroma == 0) continue;
            h = v == rd ? (g - bl) / chroma : v == g ? (bl - rd) / chroma + 2 : (rd - g) / chroma + 4;
            h = fmodf(h + hue / 60.0f, 6);
            if (h < 0) h += 6;
            d[2] = hsv(5, h, v, chroma);
            d[1] = hsv(3, h, v, chroma);
            d[0] = hsv(1, h, v, chroma);
        }
    return 1;
}

/* Blends the source rect over dst, each pixel weighted by its own alpha times alpha / 255. */
int b32Draw32(B32 *dst, int xDst, int yDst, B32 *src, int xSrc, int ySrc, int width, int height,
              unsigned char alpha)
{
    int r, c;
    if (!dst || !src || !clip2(dst, &xDst, &yDst, src, &xSrc, &ySrc, &width, &height)) return 0;
    for (r = 0; r < height; r++)
        for (c = 0; c < width; c++) {
            const unsigned char *s = pixel(src, xSrc + c, ySrc + r);
            blend(pixel(dst, xDst + c, yDst + r), s[0], s[1], s[2], s[3] * alpha / 255);
        }
    return 1;
}

/* Keeps the font for the following b32DrawFont calls; weight runs from 100 to 900 as in GDI. */
void b32SetFont(const char *face, int weight, int charSet, int pitchAndFamily, int quality,
                unsigned char italic, unsigned char underline, unsigned char strikeOut)
{
    if (font) pango_font_description_free(font);
    font = pango_font_description_new();
    pango_font_description_set_family(font, face);
    pango_font_description_set_weight(font, (PangoWeight)weight);
    pango_font_description_set_style(font, italic ? PANGO_STYLE_ITALIC : PANGO_STYLE_NORMAL);
    fontUnderline = underline;
    fontStrikeOut = strikeOut;
}

/* Draws the text size pixels high with its top left at (x, y); glyphs become opaque. */
int b32DrawFont(B32 *b, const char *str, int size, int x, int y, unsigned char red, unsigned char green,
                unsigned char blue)
{
    cairo_surface_t *mask;
    cairo_t *cr;
    PangoLayout *layout;
    PangoAttrList *attrs;
    const unsigned char *data;
    int r, c;
    if (!b || !font) return 0;
    mask = cairo_image_surface_create(CAIRO_FORMAT_A8, b->width, b->height);
    cr = cairo_create(mask);
    layout = pango_cairo_create_layout(cr);
    attrs = pango_attr_list_new();
    if (fontUnderline) pango_attr_list_insert(attrs, pango_attr_underline_new(PANGO_UNDERLINE_SINGLE));
    if (fontStrikeOut) pango_attr_list_insert(attrs, pango_attr_strikethrough_new(TRUE));
    pango_layout_set_attributes(layout, attrs);
    pango_font_description_set_absolute_size(font, size * PANGO_SCALE);
    pango_layout_set_font_description(layout, font);
    pango_layout_set_text(layout, str, -1);
    cairo_move_to(cr, x, y);
    pango_cairo_show_layout(cr, layout);
    cairo_surface_flush(mask);
    data = cairo_image_surface_get_data(mask);
    for (r = 0; r < b->height; r++) {
        const unsigned char *coverage = data + r * cairo_image_surface_get_stride(mask);
        for (c = 0; c < b->width; c++)
            if (coverage[c]) blend(pixel(b, c, r), blue, green, red, coverage[c]);
    }
    pango_attr_list_unref(attrs);
    g_object_unref(layout);
    cairo_destroy(cr);
    cairo_surface_destroy(mask);
    return 1;
}

/* Copies the rect, opaque, onto the device context: under Mono, a libgdiplus graphics. */
int b32DrawDC(void *hDC, int xDst, int yDst, B32 *src, int xSrc, int ySrc, int width, int height)
{
    void *graphics, *image;
    unsigned char *rows;
    int r, c, ok;
    if (!hDC || !src || !clip(src, &xSrc, &ySrc, &width, &height)) return 0;
    if (GdipCreateFromHDC(hDC, &graphics) != 0) return 0;
    rows = malloc((size_t)width * height * 4);
    for (r = 0; r < height; r++)
        for (c = 0; c < width; c++) {
            unsigned char *d = rows + ((size_t)r * width + c) * 4;
            memcpy(d, pixel(src, xSrc + c, ySrc + r), 3);
            d[3] = 255;
        }
    ok = GdipCreateBitmapFromScan0(width, height, width * 4, PixelFormat32bppRGB, rows, &image) == 0;
    if (ok) {
        ok = GdipDrawImageRectRectI(graphics, image, xDst, yDst, width, height, 0, 0, width, height,
                                    UnitPixel, NULL, NULL, NULL) == 0;
        GdipDisposeImage(image);
    }
    GdipDeleteGraphics(graphics);
    free(rows);
    return ok;
}
