/*
 * Stand-in for gdi32.dll on Linux (part of AFPexplorer's Windows-DLL stand-in, named in the
 * README). GDI is not rebuilt: these are plain answers for the calls that modDC makes when it
 * decodes an image onto a memory DC and reads the pixels back. A memory DC holds one selected
 * bitmap, pen, brush, font and palette; CreateDIBSection gives it real pixel memory (rows padded
 * to 4 bytes, bottom-up for a positive height, colours stored blue, green, red), which SetPixelV,
 * GetPixel, LineTo (with the selected pen) and the caller's own reads and writes share.
 * Handles are pointers to the objects; the stock objects of a new DC are never freed.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

enum { OBJ_PEN = 1, OBJ_BRUSH = 2, OBJ_DC = 3, OBJ_PAL = 5, OBJ_FONT = 6, OBJ_BITMAP = 7 };
#define CLR_INVALID 0xFFFFFFFFu

typedef struct gdiobj {
    int type;
    int stock;
    /* bitmap */
    int width, height, bpp, stride;
    unsigned char *bits;
    /* pen, brush */
    int penWidth;
    uint32_t color;
} gdiobj;

typedef struct gdidc {
    int type;
    gdiobj *bitmap, *pen, *brush, *font, *pal;
    int curX, curY;
    int stretchMode;
} gdidc;

static gdiobj stockBitmap = { OBJ_BITMAP, 1, 1, 1, 1, 4, NULL, 0, 0 };
static gdiobj stockPen = { OBJ_PEN, 1, 0, 0, 0, 0, NULL, 1, 0x000000 };
static gdiobj stockBrush = { OBJ_BRUSH, 1, 0, 0, 0, 0, NULL, 0, 0xFFFFFF };
static gdiobj stockFont = { OBJ_FONT, 1, 0, 0, 0, 0, NULL, 0, 0 };
static gdiobj stockPal = { OBJ_PAL, 1, 0, 0, 0, 0, NULL, 0, 0 };

static gdidc *as_dc(intptr_t h)
{
    gdidc *dc = (gdidc *)h;
    return (dc != NULL && dc->type == OBJ_DC) ? dc : NULL;
}

/* Address of pixel x,y (top-down) of a 24 or 32-bit bitmap, or NULL outside it. */
static unsigned char *pixel_at(gdiobj *bmp, int x, int y)
{
    if (bmp == NULL || bmp->bits == NULL || (bmp->bpp != 24 && bmp->bpp != 32)) return NULL;
    int h = bmp->height < 0 ? -bmp->height : bmp->height;
    if (x < 0 || y < 0 || x >= bmp->width || y >= h) return NULL;
    int row = bmp->height > 0 ? h - 1 - y : y;
    return bmp->bits + (size_t)row * bmp->stride + (size_t)x * (bmp->bpp / 8);
}

static void put_pixel(gdidc *dc, int x, int y, uint32_t colorref)
{
    unsigned char *p = pixel_at(dc->bitmap, x, y);
    if (p == NULL) return;
    p[0] = (colorref >> 16) & 0xFF;
    p[1] = (colorref >> 8) & 0xFF;
    p[2] = colorref & 0xFF;
}

intptr_t CreateCompatibleDC(intptr_t hdc)
{
    (void)hdc;
    gdidc *dc = calloc(1, sizeof(gdidc));
    if (dc == NULL) return 0;
    dc->type = OBJ_DC;
    dc->bitmap = &stockBitmap;
    dc->pen = &stockPen;
    dc->brush = &stockBrush;
    dc->font = &stockFont;
    dc->pal = &stockPal;
    dc->stretchMode = 1;
    return (intptr_t)dc;
}

int DeleteDC(intptr_t hdc)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL) return 0;
    dc->type = 0;
    free(dc);
    return 1;
}

/* pbmi: BITMAPINFOHEADER (biWidth at 4, biHeight at 8, biBitCount at 14) and colour table. */
intptr_t CreateDIBSection(intptr_t hdc, const unsigned char *pbmi, unsigned int usage, void **ppvBits, intptr_t hSection, uint32_t offset)
{
    (void)hdc; (void)usage; (void)hSection; (void)offset;
    int32_t w, h;
    uint16_t bpp;
    memcpy(&w, pbmi + 4, 4);
    memcpy(&h, pbmi + 8, 4);
    memcpy(&bpp, pbmi + 14, 2);
    if (w < 1 || h == 0 || bpp == 0) return 0;
    gdiobj *bmp = calloc(1, sizeof(gdiobj));
    if (bmp == NULL) return 0;
    bmp->type = OBJ_BITMAP;
    bmp->width = w;
    bmp->height = h;
    bmp->bpp = bpp;
    bmp->stride = ((w * bpp + 31) / 32) * 4;
    bmp->bits = calloc((size_t)bmp->stride * (size_t)(h < 0 ? -h : h), 1);
    if (bmp->bits == NULL) { free(bmp); return 0; }
    if (ppvBits != NULL) *ppvBits = bmp->bits;
    return (intptr_t)bmp;
}

intptr_t CreatePen(int style, int width, uint32_t color)
{
    (void)style;
    gdiobj *pen = calloc(1, sizeof(gdiobj));
    if (pen == NULL) return 0;
    pen->type = OBJ_PEN;
    pen->penWidth = width < 1 ? 1 : width;
    pen->color = color & 0xFFFFFF;
    return (intptr_t)pen;
}

intptr_t SelectObject(intptr_t hdc, intptr_t h)
{
    gdidc *dc = as_dc(hdc);
    gdiobj *obj = (gdiobj *)h;
    if (dc == NULL || obj == NULL) return 0;
    gdiobj *prev;
    switch (obj->type) {
    case OBJ_BITMAP: prev = dc->bitmap; dc->bitmap = obj; break;
    case OBJ_PEN: prev = dc->pen; dc->pen = obj; break;
    case OBJ_BRUSH: prev = dc->brush; dc->brush = obj; break;
    case OBJ_FONT: prev = dc->font; dc->font = obj; break;
    default: return 0;
    }
    return (intptr_t)prev;
}

intptr_t GetCurrentObject(intptr_t hdc, unsigned int type)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL) return 0;
    switch (type) {
    case OBJ_BITMAP: return (intptr_t)dc->bitmap;
    case OBJ_PEN: return (intptr_t)dc->pen;
    case OBJ_BRUSH: return (intptr_t)dc->brush;
    case OBJ_FONT: return (intptr_t)dc->font;
    case OBJ_PAL: return (intptr_t)dc->pal;
    default: return 0;
    }
}

int DeleteObject(intptr_t h)
{
    gdiobj *obj = (gdiobj *)h;
    if (obj == NULL) return 0;
    if (obj->stock) return 1;
    free(obj->bits);
    obj->type = 0;
    free(obj);
    return 1;
}

/* A bitmap gives BITMAP and, when cb allows, the DIBSECTION header after it. */
int GetObjectA(intptr_t h, int cb, unsigned char *buf)
{
    gdiobj *obj = (gdiobj *)h;
    if (obj == NULL || obj->type != OBJ_BITMAP) return 0;
    const int ptrOff = sizeof(void *) == 8 ? 24 : 20;
    const int bitmapSize = ptrOff + (int)sizeof(void *);
    const int dibSize = bitmapSize + 40 + 12 + (int)sizeof(void *) + 4;
    if (buf == NULL) return cb >= dibSize ? dibSize : bitmapSize;
    if (cb < bitmapSize) return 0;
    int32_t v[4] = { 0, obj->width, obj->height < 0 ? -obj->height : obj->height, obj->stride };
    uint16_t planes = 1, bpp = (uint16_t)obj->bpp;
    memset(buf, 0, (size_t)(cb >= dibSize ? dibSize : bitmapSize));
    memcpy(buf, v, 16);
    memcpy(buf + 16, &planes, 2);
    memcpy(buf + 18, &bpp, 2);
    memcpy(buf + ptrOff, &obj->bits, sizeof(void *));
    if (cb < dibSize) return bitmapSize;
    int32_t bih[3] = { 40, obj->width, obj->height };
    memcpy(buf + bitmapSize, bih, 12);
    memcpy(buf + bitmapSize + 12, &planes, 2);
    memcpy(buf + bitmapSize + 14, &bpp, 2);
    int32_t sizeImage = obj->stride * (obj->height < 0 ? -obj->height : obj->height);
    memcpy(buf + bitmapSize + 20, &sizeImage, 4);
    return dibSize;
}

int GetClipBox(intptr_t hdc, int32_t *rect)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL || rect == NULL) return 0;
    rect[0] = 0;
    rect[1] = 0;
    rect[2] = dc->bitmap->width;
    rect[3] = dc->bitmap->height < 0 ? -dc->bitmap->height : dc->bitmap->height;
    return 2; /* SIMPLEREGION */
}

int SetStretchBltMode(intptr_t hdc, int mode)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL) return 0;
    int prev = dc->stretchMode;
    dc->stretchMode = mode;
    return prev;
}

int SetBrushOrgEx(intptr_t hdc, int x, int y, int32_t *prevPoint)
{
    (void)x; (void)y;
    if (as_dc(hdc) == NULL) return 0;
    if (prevPoint != NULL) prevPoint[0] = prevPoint[1] = 0;
    return 1;
}

int SetPixelV(intptr_t hdc, int x, int y, uint32_t color)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL || pixel_at(dc->bitmap, x, y) == NULL) return 0;
    put_pixel(dc, x, y, color);
    return 1;
}

uint32_t GetPixel(intptr_t hdc, int x, int y)
{
    gdidc *dc = as_dc(hdc);
    unsigned char *p = dc == NULL ? NULL : pixel_at(dc->bitmap, x, y);
    if (p == NULL) return CLR_INVALID;
    return (uint32_t)p[2] | ((uint32_t)p[1] << 8) | ((uint32_t)p[0] << 16);
}

int MoveToEx(intptr_t hdc, int x, int y, int32_t *prevPoint)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL) return 0;
    if (prevPoint != NULL) { prevPoint[0] = dc->curX; prevPoint[1] = dc->curY; }
    dc->curX = x;
    dc->curY = y;
    return 1;
}

/* A line from the current position up to, not including, x,y in the pen's colour and width. */
int LineTo(intptr_t hdc, int x, int y)
{
    gdidc *dc = as_dc(hdc);
    if (dc == NULL) return 0;
    int x0 = dc->curX, y0 = dc->curY;
    int dx = abs(x - x0), sx = x0 < x ? 1 : -1;
    int dy = -abs(y - y0), sy = y0 < y ? 1 : -1;
    int err = dx + dy;
    int w = dc->pen->penWidth, half = (w - 1) / 2;
    while (x0 != x || y0 != y) {
        for (int py = 0; py < w; py++)
            for (int px = 0; px < w; px++)
                put_pixel(dc, x0 - half + px, y0 - half + py, dc->pen->color);
        int e2 = 2 * err;
        if (e2 >= dy) { err += dy; x0 += sx; }
        if (e2 <= dx) { err += dx; y0 += sy; }
    }
    dc->curX = x;
    dc->curY = y;
    return 1;
}
