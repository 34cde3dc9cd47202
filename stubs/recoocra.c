/* Stand-in for recoocra.dll, the OCR-A engine, built into librecoocra.so where Mono looks for
   "recoocra.dll". It reads the DIB behind a clipboard handle of the user32.dll stand-in
   (stubs/user32.c) and hands the recognition of its text lines to tesseract. */
#include <stdlib.h>
#include <string.h>
#include <tesseract/capi.h>

#define OCRA_OK 0
#define OCRA_NOMEM -1
#define OCRA_NORESOURCE -2
#define OCRA_INVALIDHANDLE -3
#define OCRA_INVALIDDIB -4
#define OCRA_INVALIDLINE -5
#define SESSIONS 16

void *GlobalLock(int hMem);
int GlobalSize(int hMem);

/* The field order of OCRADemo.Rect. */
typedef struct { int Top, Left, Right, Bottom; } Rect;

typedef struct { char text[16]; float confidence; Rect rect; } Symbol;

typedef struct {
    TessBaseAPI *api;
    Symbol *symbols;
    int symbolCount;
    int *lineStarts; /* lineCount + 1 entries: where each line's symbols begin, then the end */
    int lineCount;
} Session;

static Session *sessions[SESSIONS];

static Session *find(int handle)
{
    return handle > 0 && handle <= SESSIONS ? sessions[handle - 1] : NULL;
}

static Session *findLine(int handle, int line, int *result)
{
    Session *session = find(handle);

    *result = !session ? OCRA_INVALIDHANDLE : line < 0 || line >= session->lineCount ? OCRA_INVALIDLINE : OCRA_OK;
    return *result == OCRA_OK ? session : NULL;
}

static unsigned int word(const unsigned char *p, int bytes)
{
    return bytes == 2 ? p[0] | p[1] << 8 : p[0] | p[1] << 8 | p[2] << 16 | (unsigned int)p[3] << 24;
}

int OCRA_Init(const char *Name, const char *Key, int *SessionHandle)
{
    int i;

    for (i = 0; i < SESSIONS && sessions[i]; i++)
        ;
    if (i == SESSIONS)
        return OCRA_NORESOURCE;
    if (!(sessions[i] = calloc(1, sizeof(Session))) || !(sessions[i]->api = TessBaseAPICreate())) {
        free(sessions[i]);
        sessions[i] = NULL;
        return OCRA_NOMEM;
    }
    if (TessBaseAPIInit3(sessions[i]->api, NULL, "eng") != 0) {
        TessBaseAPIDelete(sessions[i]->api);
        free(sessions[i]);
        sessions[i] = NULL;
        return OCRA_NORESOURCE;
    }
    *SessionHandle = i + 1;
    return OCRA_OK;
}

int OCRA_Done(int Session_)
{
    Session *session = find(Session_);

    if (!session)
        return OCRA_INVALIDHANDLE;
    TessBaseAPIEnd(session->api);
    TessBaseAPIDelete(session->api);
    free(session->symbols);
    free(session->lineStarts);
    free(session);
    sessions[Session_ - 1] = NULL;
    return OCRA_OK;
}

/* Turns the DIB (BITMAPINFOHEADER; 1, 4 or 8 bits with a palette, 24 or 32 bits) into top-down
   RGB rows, or gives NULL for one that can't be read. */
static unsigned char *readDib(const unsigned char *dib, int size, int *width, int *height)
{
    int headerSize, bits, compression, colors, stride, topDown, x, y;
    const unsigned char *palette, *pixels, *row, *pixel;
    unsigned char *rgb, *out;
    unsigned int index;

    if (!dib || size < 40)
        return NULL;
    headerSize = word(dib, 4);
    *width = (int)word(dib + 4, 4);
    /* A negative height stores the rows top-down, a positive one bottom-up. */
    topDown = (int)word(dib + 8, 4) < 0;
    *height = abs((int)word(dib + 8, 4));
    bits = word(dib + 14, 2);
    compression = word(dib + 16, 4);
    if (headerSize < 40 || headerSize > size || *width <= 0 || *height <= 0 || *width > 65536 || *height > 65536
        || (bits != 1 && bits != 4 && bits != 8 && bits != 24 && bits != 32)
        || (compression != 0 && !(compression == 3 && bits == 32)))
        return NULL;
    colors = bits > 8 ? 0 : word(dib + 32, 4) ? (int)word(dib + 32, 4) : 1 << bits;
    palette = dib + headerSize + (compression == 3 && headerSize == 40 ? 12 : 0);
    pixels = palette + 4 * colors;
    stride = (*width * bits + 31) / 32 * 4;
    if ((bits <= 8 && (colors < 1 || colors > 1 << bits)) || pixels - dib + (long)stride * *height > size || !(rgb = malloc((size_t)*width * *height * 3)))
        return NULL;
    out = rgb;
    for (y = 0; y < *height; y++) {
        row = pixels + (long)stride * (topDown ? y : *height - 1 - y);
        for (x = 0; x < *width; x++, out += 3) {
            if (bits <= 8) {
                index = row[x * bits / 8] >> (8 - bits - x * bits % 8) & ((1 << bits) - 1);
                pixel = palette + 4 * (index < (unsigned int)colors ? index : 0);
            } else
                pixel = row + x * bits / 8;
            out[0] = pixel[2];
            out[1] = pixel[1];
            out[2] = pixel[0];
        }
    }
    return rgb;
}

int OCRA_Read(int Session_, int DIB, unsigned char SingleLine)
{
    Session *session = find(Session_);
    TessResultIterator *result;
    TessPageIterator *page;
    Symbol *symbol;
    unsigned char *rgb;
    char *text;
    int width, height;

    if (!session)
        return OCRA_INVALIDHANDLE;
    session->symbolCount = session->lineCount = 0;
    if (!(rgb = readDib(GlobalLock(DIB), GlobalSize(DIB), &width, &height)))
        return OCRA_INVALIDDIB;
    TessBaseAPISetPageSegMode(session->api, SingleLine ? PSM_SINGLE_LINE : PSM_AUTO);
    TessBaseAPISetImage(session->api, rgb, width, height, 3, width * 3);
    TessBaseAPISetSourceResolution(session->api, 300);
    if (TessBaseAPIRecognize(session->api, NULL) == 0 && (result = TessBaseAPIGetIterator(session->api))) {
        page = TessResultIteratorGetPageIterator(result);
        do {
            if (!(text = TessResultIteratorGetUTF8Text(result, RIL_SYMBOL)))
                continue;
            session->symbols = realloc(session->symbols, (session->symbolCount + 1) * sizeof(Symbol));
            session->lineStarts = realloc(session->lineStarts, (session->lineCount + 2) * sizeof(int));
            if (!session->symbols || !session->lineStarts) {
                session->symbolCount = session->lineCount = 0;
                TessDeleteText(text);
                break;
            }
            if (session->lineCount == 0 || TessPageIteratorIsAtBeginningOf(page, RIL_TEXTLINE))
                session->lineStarts[session->lineCount++] = session->symbolCount;
            symbol = &session->symbols[session->symbolCount++];
            strncpy(symbol->text, text, sizeof(symbol->text) - 1);
            symbol->text[sizeof(symbol->text) - 1] = 0;
            symbol->confidence = TessResultIteratorConfidence(result, RIL_SYMBOL) / 100;
            TessPageIteratorBoundingBox(page, RIL_SYMBOL, &symbol->rect.Left, &symbol->rect.Top,
                                        &symbol->rect.Right, &symbol->rect.Bottom);
            session->lineStarts[session->lineCount] = session->symbolCount;
            TessDeleteText(text);
        } while (TessPageIteratorNext(page, RIL_SYMBOL));
        TessResultIteratorDelete(result);
    }
    TessBaseAPIClear(session->api);
    free(rgb);
    return OCRA_OK;
}

int OCRA_ResultLinesCount(int Session_, int *Count)
{
    Session *session = find(Session_);

    if (!session)
        return OCRA_INVALIDHANDLE;
    *Count = session->lineCount;
    return OCRA_OK;
}

int OCRA_ResultLineLength(int Session_, int LineIndex, int *Count)
{
    int result;
    Session *session = findLine(Session_, LineIndex, &result);

    if (session)
        *Count = session->lineStarts[LineIndex + 1] - session->lineStarts[LineIndex];
    return result;
}

int OCRA_ResultLineChars(int Session_, int LineIndex, char *Buffer)
{
    int result, i;
    Session *session = findLine(Session_, LineIndex, &result);

    if (session)
        for (*Buffer = 0, i = session->lineStarts[LineIndex]; i < session->lineStarts[LineIndex + 1]; i++)
            strcat(Buffer, session->symbols[i].text);
    return result;
}

int OCRA_ResultLineConfidences(int Session_, int LineIndex, float *Buffer)
{
    int result, i;
    Session *session = findLine(Session_, LineIndex, &result);

    if (session)
        for (i = session->lineStarts[LineIndex]; i < session->lineStarts[LineIndex + 1]; i++)
            *Buffer++ = session->symbols[i].confidence;
    return result;
}

int OCRA_ResultLineRects(int Session_, int LineIndex, Rect *Buffer)
{
    int result, i;
    Session *session = findLine(Session_, LineIndex, &result);

    if (session)
        for (i = session->lineStarts[LineIndex]; i < session->lineStarts[LineIndex + 1]; i++)
            *Buffer++ = session->symbols[i].rect;
    return result;
}
