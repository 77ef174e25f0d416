/* Stand-in for the gdi32 calls that Wordcnv declares: records what is drawn into a real EMF file. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_DC 16
#define MAX_OBJ 1024
#define STOCK 0x80000000u

enum { OBJ_NONE, OBJ_PEN, OBJ_BRUSH, OBJ_FONT };

typedef struct {
	int kind;
	uint32_t style, width, color, hatch;         /* pen and brush */
	int32_t lf[5];                               /* font: height, width, escapement, orientation, weight */
	uint8_t lfb[8];                              /* italic, underline, strike, charset, out, clip, quality, pitch */
	uint16_t face[32];
	int emfIndex[MAX_DC];                        /* index in each open metafile, 0 when not defined there */
} GdiObject;

typedef struct {
	int used;
	char *path;
	uint8_t *buf;
	size_t len, cap;
	uint32_t records;
	int32_t frame[4];
	uint8_t slots[256];                          /* metafile object indexes in use */
	uint32_t selected[4];                        /* current pen, brush, font handle per kind */
} EmfDc;

static GdiObject objs[MAX_OBJ];
static EmfDc dcs[MAX_DC];

static void put(EmfDc *d, const void *p, size_t n)
{
	if (d->len + n > d->cap) {
		d->cap = (d->len + n) * 2 + 1024;
		d->buf = realloc(d->buf, d->cap);
	}
	memcpy(d->buf + d->len, p, n);
	d->len += n;
}

static void put32(EmfDc *d, uint32_t v) { put(d, &v, 4); }

static void record(EmfDc *d, uint32_t type, const uint32_t *body, int words)
{
	put32(d, type);
	put32(d, 8 + words * 4);
	put(d, body, words * 4);
	d->records++;
}

static EmfDc *dcOf(int hdc) { return hdc >= 1 && hdc <= MAX_DC && dcs[hdc - 1].used ? &dcs[hdc - 1] : NULL; }
static GdiObject *objOf(int h) { return h >= 1 && h < MAX_OBJ && objs[h].kind != OBJ_NONE ? &objs[h] : NULL; }

/* UTF-8 (mono's marshalling of an ANSI string) to UTF-16; width counts Shift_JIS bytes. */
static int utf8to16(const char *s, uint16_t *out, int max, int sjisBytes)
{
	const unsigned char *p = (const unsigned char *)s;
	int n = 0, bytes = 0;
	while (*p && n < max) {
		uint32_t c;
		if (*p < 0x80) c = *p++;
		else if ((*p & 0xE0) == 0xC0) { c = (*p & 0x1F) << 6 | (p[1] & 0x3F); p += 2; }
		else if ((*p & 0xF0) == 0xE0) { c = (*p & 0x0F) << 12 | (p[1] & 0x3F) << 6 | (p[2] & 0x3F); p += 3; }
		else { c = '?'; p += 4; }
		int w = (c < 0x80 || (c >= 0xFF61 && c <= 0xFF9F)) ? 1 : 2;
		if (sjisBytes >= 0 && bytes + w > sjisBytes) break;
		bytes += w;
		out[n++] = (uint16_t)c;
	}
	return n;
}

/* Visual Basic passes a Declare's "ByVal ... As String" by reference and mono copies it back after
 * the call from as many bytes of the UTF-8 buffer as the string has characters, which fails inside
 * a multi-byte character. The buffer is cut after the last whole character within that length and
 * padded with spaces, so the copy-back succeeds; Wordcnv does not read its copy after these calls. */
static void fitCopyBack(const char *s)
{
	unsigned char *p = (unsigned char *)s;
	int chars = 0, keep = 0;
	for (int i = 0; p[i]; i++)
		if ((p[i] & 0xC0) != 0x80) chars++;
	for (int i = 0; i < chars && p[i]; i++)
		if ((p[i] & 0xC0) != 0x80) keep = i;
	if (chars && (p[chars] & 0xC0) == 0x80) memset(p + keep, ' ', chars - keep);
}

static int allocObject(int kind)
{
	for (int i = 1; i < MAX_OBJ; i++)
		if (objs[i].kind == OBJ_NONE) {
			memset(&objs[i], 0, sizeof objs[i]);
			objs[i].kind = kind;
			return i;
		}
	return 0;
}

static void defineIn(int dcNo, int h)
{
	EmfDc *d = &dcs[dcNo];
	GdiObject *o = &objs[h];
	int ix = 1;
	while (ix < 256 && d->slots[ix]) ix++;
	d->slots[ix] = 1;
	o->emfIndex[dcNo] = ix;
	if (o->kind == OBJ_PEN) {
		uint32_t b[] = { ix, o->style, o->width, 0, o->color };
		record(d, 38, b, 5);                     /* EMR_CREATEPEN */
	} else if (o->kind == OBJ_BRUSH) {
		uint32_t b[] = { ix, o->style, o->color, o->hatch };
		record(d, 39, b, 4);                     /* EMR_CREATEBRUSHINDIRECT */
	} else {
		uint32_t b[24];
		b[0] = ix;
		memcpy(&b[1], o->lf, 20);
		memcpy(&b[6], o->lfb, 8);
		memcpy(&b[8], o->face, 64);
		record(d, 82, b, 24);                    /* EMR_EXTCREATEFONTINDIRECTW */
	}
}

int CreateEnhMetaFileA(int hdcRef, const char *fileName, const int32_t *rect, const char *description)
{
	for (int i = 0; i < MAX_DC; i++) {
		if (dcs[i].used) continue;
		EmfDc *d = &dcs[i];
		memset(d, 0, sizeof *d);
		d->used = 1;
		d->path = strdup(fileName);
		if (rect) memcpy(d->frame, rect, 16);
		d->selected[OBJ_PEN] = STOCK | 7;        /* BLACK_PEN */
		d->selected[OBJ_BRUSH] = STOCK | 0;      /* WHITE_BRUSH */
		d->selected[OBJ_FONT] = STOCK | 13;      /* SYSTEM_FONT */
		uint32_t zero[25] = { 0 };
		record(d, 1, zero, 25);                  /* EMR_HEADER, completed on close */
		return i + 1;
	}
	return 0;
}

int CloseEnhMetaFile(int hdc)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t eof[] = { 0, 16, 20 };
	record(d, 14, eof, 3);                       /* EMR_EOF */
	int32_t *f = d->frame;
	uint32_t *h = (uint32_t *)d->buf;
	int32_t px[4];
	for (int i = 0; i < 4; i++) px[i] = (int32_t)((int64_t)f[i] * 96 / 2540);
	memcpy(&h[2], px, 16);                       /* rclBounds, device pixels at 96 dpi */
	memcpy(&h[6], f, 16);                        /* rclFrame, 0.01 mm */
	h[10] = 0x464D4520;                          /* " EMF" */
	h[11] = 0x10000;
	h[12] = (uint32_t)d->len;
	h[13] = d->records;
	h[14] = 256;                                 /* nHandles */
	h[18] = 1920; h[19] = 1080;                  /* reference device, 96 dpi */
	h[20] = 508; h[21] = 286;
	h[25] = 508000; h[26] = 285750;              /* szlMicrometers */
	FILE *fp = fopen(d->path, "wb");
	if (fp) {
		fwrite(d->buf, 1, d->len, fp);
		fclose(fp);
	}
	for (int i = 1; i < MAX_OBJ; i++) objs[i].emfIndex[hdc - 1] = 0;
	free(d->buf);
	free(d->path);
	d->used = 0;
	return fp ? hdc + 0x100 : 0;
}

int DeleteEnhMetaFile(int hemf) { return hemf != 0; }

int SetMapMode(int hdc, int mode)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t b[] = { (uint32_t)mode };
	record(d, 17, b, 1);
	return 1;
}

int SetBkMode(int hdc, int mode)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t b[] = { (uint32_t)mode };
	record(d, 18, b, 1);
	return 2;
}

int CreatePen(int style, int width, int color)
{
	int h = allocObject(OBJ_PEN);
	if (h) { objs[h].style = style; objs[h].width = width; objs[h].color = color; }
	return h;
}

int CreateSolidBrush(int color)
{
	int h = allocObject(OBJ_BRUSH);
	if (h) { objs[h].style = 0; objs[h].color = color; }
	return h;
}

int CreateHatchBrush(int hatch, int color)
{
	int h = allocObject(OBJ_BRUSH);
	if (h) { objs[h].style = 2; objs[h].color = color; objs[h].hatch = hatch; }
	return h;
}

int CreateFontA(int height, int width, int escapement, int orientation, int weight, int italic, int underline,
	int strike, int charset, int outPrecision, int clipPrecision, int quality, int pitch, const char *face)
{
	int h = allocObject(OBJ_FONT);
	if (!h) return 0;
	GdiObject *o = &objs[h];
	int32_t lf[] = { height, width, escapement, orientation, weight };
	uint8_t lfb[] = { italic, underline, strike, charset, outPrecision, clipPrecision, quality, pitch };
	memcpy(o->lf, lf, sizeof lf);
	memcpy(o->lfb, lfb, sizeof lfb);
	if (face) {
		utf8to16(face, o->face, 31, -1);
		fitCopyBack(face);
	}
	return h;
}

int SelectObject(int hdc, int h)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t uh = (uint32_t)h, ix;
	int kind;
	GdiObject *o = objOf(h);
	if (o) {
		kind = o->kind;
		if (!o->emfIndex[hdc - 1]) defineIn(hdc - 1, h);
		ix = o->emfIndex[hdc - 1];
	} else if (uh & STOCK) {
		uint32_t n = uh & 0xFF;
		kind = n <= 5 ? OBJ_BRUSH : n <= 8 ? OBJ_PEN : OBJ_FONT;
		ix = uh;
	} else {
		return 0;
	}
	uint32_t prev = d->selected[kind];
	d->selected[kind] = uh;
	uint32_t b[] = { ix };
	record(d, 37, b, 1);                         /* EMR_SELECTOBJECT */
	return (int)prev;
}

int DeleteObject(int h)
{
	GdiObject *o = objOf(h);
	if (!o) return 0;
	for (int i = 0; i < MAX_DC; i++) {
		if (!dcs[i].used || !o->emfIndex[i]) continue;
		uint32_t b[] = { (uint32_t)o->emfIndex[i] };
		record(&dcs[i], 40, b, 1);               /* EMR_DELETEOBJECT */
		dcs[i].slots[o->emfIndex[i]] = 0;
	}
	o->kind = OBJ_NONE;
	return 1;
}

int MoveToEx(int hdc, int x, int y, int32_t *previous)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t b[] = { (uint32_t)x, (uint32_t)y };
	record(d, 27, b, 2);
	return 1;
}

int LineTo(int hdc, int x, int y)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t b[] = { (uint32_t)x, (uint32_t)y };
	record(d, 54, b, 2);
	return 1;
}

int Arc(int hdc, int x1, int y1, int x2, int y2, int x3, int y3, int x4, int y4)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t b[] = { x1, y1, x2, y2, x3, y3, x4, y4 };
	record(d, 45, b, 8);
	return 1;
}

int Ellipse(int hdc, int x1, int y1, int x2, int y2)
{
	EmfDc *d = dcOf(hdc);
	if (!d) return 0;
	uint32_t b[] = { x1, y1, x2, y2 };
	record(d, 42, b, 4);
	return 1;
}

int Polygon(int hdc, const int32_t *pts, int count)
{
	EmfDc *d = dcOf(hdc);
	if (!d || count < 1) return 0;
	int32_t bx[4] = { pts[0], pts[1], pts[0], pts[1] };
	for (int i = 1; i < count; i++) {
		if (pts[2 * i] < bx[0]) bx[0] = pts[2 * i];
		if (pts[2 * i + 1] < bx[1]) bx[1] = pts[2 * i + 1];
		if (pts[2 * i] > bx[2]) bx[2] = pts[2 * i];
		if (pts[2 * i + 1] > bx[3]) bx[3] = pts[2 * i + 1];
	}
	put32(d, 3);                                 /* EMR_POLYGON */
	put32(d, 28 + 8 * count);
	put(d, bx, 16);
	put32(d, count);
	put(d, pts, 8 * count);
	d->records++;
	return 1;
}

int TextOutA(int hdc, int x, int y, const char *text, int count)
{
	EmfDc *d = dcOf(hdc);
	if (!d || !text) return 0;
	uint16_t w[1024];
	int n = utf8to16(text, w, 1024, count);
	fitCopyBack(text);
	int strBytes = (n * 2 + 3) & ~3;
	int32_t height = 100;
	GdiObject *f = objOf((int)d->selected[OBJ_FONT]);
	if (f && f->lf[0]) height = f->lf[0] < 0 ? -f->lf[0] : f->lf[0];
	put32(d, 84);                                /* EMR_EXTTEXTOUTW */
	put32(d, 76 + strBytes + 4 * n);
	int32_t bounds[] = { 0, 0, -1, -1 };
	put(d, bounds, 16);
	put32(d, 1);                                 /* GM_COMPATIBLE */
	float scale = 0;
	put(d, &scale, 4);
	put(d, &scale, 4);
	int32_t ref[] = { x, y };
	put(d, ref, 8);
	put32(d, n);
	put32(d, 76);                                /* offString */
	put32(d, 0);                                 /* fOptions */
	int32_t rcl[] = { 0, 0, -1, -1 };
	put(d, rcl, 16);
	put32(d, 76 + strBytes);                     /* offDx */
	uint8_t pad[4] = { 0 };
	put(d, w, n * 2);
	put(d, pad, strBytes - n * 2);
	for (int i = 0; i < n; i++)
		put32(d, (w[i] < 0x80 || (w[i] >= 0xFF61 && w[i] <= 0xFF9F)) ? height / 2 : height);
	d->records++;
	return 1;
}
