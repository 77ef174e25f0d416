/* Stand-in for the gdi32 calls of JalvoRia.ExcelCreator.Xlsx (Hdc, View): a device context is a libgdiplus graphics on a bitmap, and text metrics come from the selected GDI+ font. */
#include <stdint.h>
#include <stddef.h>
#include <string.h>
#include <math.h>

typedef void *GpObj;
typedef struct { float x, y, w, h; } RectF;
typedef struct { uint32_t version; void *callback; int noThread, noCodecs; } StartupInput;

int GdiplusStartup(uintptr_t *token, const StartupInput *input, void *output);
int GdipCreateBitmapFromScan0(int w, int h, int stride, int format, void *scan0, GpObj *bitmap);
int GdipGetImageGraphicsContext(GpObj image, GpObj *graphics);
int GdipDeleteGraphics(GpObj graphics);
int GdipDisposeImage(GpObj image);
int GdipGetDpiY(GpObj graphics, float *dpi);
int GdipGetFontSize(GpObj font, float *size);
int GdipGetFontUnit(GpObj font, int *unit);
int GdipGetFontStyle(GpObj font, int *style);
int GdipGetFamily(GpObj font, GpObj *family);
int GdipDeleteFontFamily(GpObj family);
int GdipGetEmHeight(GpObj family, int style, uint16_t *value);
int GdipGetCellAscent(GpObj family, int style, uint16_t *value);
int GdipGetCellDescent(GpObj family, int style, uint16_t *value);
int GdipGetLineSpacing(GpObj family, int style, uint16_t *value);
int GdipStringFormatGetGenericTypographic(GpObj *format);
int GdipCloneStringFormat(GpObj format, GpObj *clone);
int GdipSetStringFormatFlags(GpObj format, int flags);
int GdipMeasureString(GpObj graphics, const uint16_t *text, int length, GpObj font, const RectF *layout,
	GpObj format, RectF *box, int *fitted, int *lines);

#define MAX_DC 64

typedef struct {
	int32_t tmHeight, tmAscent, tmDescent, tmInternalLeading, tmExternalLeading, tmAveCharWidth, tmMaxCharWidth,
		tmWeight, tmOverhang, tmDigitizedAspectX, tmDigitizedAspectY;
	uint8_t tmFirstChar, tmLastChar, tmDefaultChar, tmBreakChar;   /* mono marshals CharSet.Auto as ANSI */
	uint8_t tmItalic, tmUnderlined, tmStruckOut, tmPitchAndFamily, tmCharSet;
} TextMetricA;

static struct { GpObj graphics, bitmap; } dcs[MAX_DC];          /* contexts made here */
static struct { GpObj hdc, font; } selected[MAX_DC];            /* font selected into a graphics */
static GpObj measure, format;                                   /* measuring graphics: a graphics given as HDC is busy */

static GpObj newGraphics(GpObj *bitmap)
{
	GpObj g = NULL;
	uintptr_t token;
	StartupInput in = { 1, NULL, 0, 0 };
	GdiplusStartup(&token, &in, NULL);                          /* the DC may come before System.Drawing starts GDI+ */
	if (GdipCreateBitmapFromScan0(1, 1, 0, 0x0026200A, NULL, bitmap) != 0)
		return NULL;
	if (GdipGetImageGraphicsContext(*bitmap, &g) != 0) {
		GdipDisposeImage(*bitmap);
		return NULL;
	}
	return g;
}

GpObj CreateDC(const char *driver, const char *device, const char *output, void *init)
{
	for (int i = 0; i < MAX_DC; i++)
		if (!dcs[i].graphics)
			return dcs[i].graphics = newGraphics(&dcs[i].bitmap);
	return NULL;
}

GpObj CreateCompatibleDC(GpObj hdc) { return CreateDC(NULL, NULL, NULL, NULL); }

int DeleteDC(GpObj hdc)
{
	for (int i = 0; i < MAX_DC; i++)
		if (hdc && dcs[i].graphics == hdc) {
			GdipDeleteGraphics(hdc);
			GdipDisposeImage(dcs[i].bitmap);
			dcs[i].graphics = dcs[i].bitmap = NULL;
			return 1;
		}
	return 0;
}

/* Only fonts are selected here: on mono Font.ToHfont() hands out the GpFont itself. Selecting
   back the nothing that was there first frees the slot. */
GpObj SelectObject(GpObj hdc, GpObj object)
{
	int free = -1;
	for (int i = 0; i < MAX_DC; i++) {
		if (selected[i].hdc == hdc) {
			GpObj old = selected[i].font;
			selected[i].font = object;
			if (!object)
				selected[i].hdc = NULL;
			return old;
		}
		if (!selected[i].hdc && free < 0)
			free = i;
	}
	if (free < 0)
		return NULL;
	selected[free].hdc = hdc;
	selected[free].font = object;
	return NULL;
}

/* The font belongs to its Font object, which frees it on Dispose. */
int DeleteObject(GpObj object) { return object != NULL; }

static GpObj fontOf(GpObj hdc)
{
	for (int i = 0; i < MAX_DC; i++)
		if (selected[i].hdc == hdc && hdc)
			return selected[i].font;
	return NULL;
}

static void makeMeasure(void)
{
	GpObj bitmap, typographic;
	if (measure)
		return;
	measure = newGraphics(&bitmap);
	GdipStringFormatGetGenericTypographic(&typographic);
	GdipCloneStringFormat(typographic, &format);
	GdipSetStringFormatFlags(format, 0x6004 | 0x0800);          /* typographic, and trailing spaces counted */
}

static float textWidth(GpObj font, const uint16_t *text, int length)
{
	RectF layout = { 0, 0, 0, 0 }, box = { 0, 0, 0, 0 };
	int fitted, lines;
	makeMeasure();
	if (length > 0)
		GdipMeasureString(measure, text, length, font, &layout, format, &box, &fitted, &lines);
	return box.w;
}

int GetTextMetrics(GpObj hdc, TextMetricA *tm)
{
	GpObj font = fontOf(hdc), family = NULL;
	float size, dpi = 96;
	int unit, style;
	uint16_t em, ascent, descent, spacing, x = 'x', w = 'W';
	if (!font || GdipGetFontSize(font, &size) || GdipGetFamily(font, &family))
		return 0;
	GdipGetFontUnit(font, &unit);
	GdipGetFontStyle(font, &style);
	makeMeasure();
	GdipGetDpiY(measure, &dpi);
	static const float perInch[] = { 0, 0, 0, 72, 1, 300, 25.4f };   /* world, display, pixel, point, inch, document, mm */
	if (unit >= 3 && unit <= 6)
		size = size * dpi / perInch[unit];
	GdipGetEmHeight(family, style, &em);
	GdipGetCellAscent(family, style, &ascent);
	GdipGetCellDescent(family, style, &descent);
	GdipGetLineSpacing(family, style, &spacing);
	GdipDeleteFontFamily(family);
	memset(tm, 0, sizeof *tm);
	tm->tmAscent = (int32_t)lroundf(size * ascent / em);
	tm->tmDescent = (int32_t)lroundf(size * descent / em);
	tm->tmHeight = tm->tmAscent + tm->tmDescent;
	tm->tmInternalLeading = tm->tmHeight - (int32_t)lroundf(size);
	tm->tmExternalLeading = (int32_t)lroundf(size * spacing / em) - tm->tmHeight;
	if (tm->tmExternalLeading < 0)
		tm->tmExternalLeading = 0;
	tm->tmAveCharWidth = (int32_t)lroundf(textWidth(font, &x, 1));
	tm->tmMaxCharWidth = (int32_t)lroundf(textWidth(font, &w, 1));
	tm->tmWeight = style & 1 ? 700 : 400;
	tm->tmDigitizedAspectX = tm->tmDigitizedAspectY = (int32_t)dpi;
	tm->tmFirstChar = 0x20;
	tm->tmLastChar = 0xFF;
	tm->tmDefaultChar = '?';
	tm->tmBreakChar = 0x20;
	tm->tmItalic = (style & 2) != 0;
	tm->tmUnderlined = (style & 4) != 0;
	tm->tmStruckOut = (style & 8) != 0;
	tm->tmPitchAndFamily = 0x06;                                /* vector, TrueType */
	tm->tmCharSet = 1;                                          /* DEFAULT_CHARSET */
	return 1;
}

/* Width of the advances of the string, height of the font (tmHeight). */
int GetTextExtentPoint32W(GpObj hdc, const uint16_t *text, int length, int32_t *size)
{
	TextMetricA tm;
	if (!GetTextMetrics(hdc, &tm))
		return 0;
	size[0] = (int32_t)lroundf(textWidth(fontOf(hdc), text, length));
	size[1] = tm.tmHeight;
	return 1;
}
