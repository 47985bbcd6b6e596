/* Stand-in for avifil32.dll, which Windows alone has: the AVIFile calls that AVI_APIs declares.
   It writes a real AVI (RIFF) file with one video stream. It has no compressors: a compressed
   stream is the source stream itself, its handler none or 'DIB ', and each frame is stored as
   given, an uncompressed DIB chunk that is a key frame. AVISaveOptions, a dialog on Windows,
   answers with its one choice, full frames ('DIB '). A file handle is a small number, and a
   stream is its file's handle. The host is taken to be little-endian, as the file format is. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define AVIERR_FILEWRITE 0x8004406E
#define AVIERR_FILEOPEN 0x8004406F
#define AVIERR_BADHANDLE 0x8004406C
#define AVIERR_NOCOMPRESSOR 0x80044071
#define FCC_DIB 0x20424944 /* 'DIB ', full frames */
#define OF_CREATE 0x1000
#define AVIF_HASINDEX 0x10
#define AVIIF_KEYFRAME 0x10
#define AVICOMPRESSF_KEYFRAMES 0x4
#define AVICOMPRESSF_VALID 0x8
#define MAX_FILES 16
/* Everything before the first frame: RIFF, hdrl with avih, strl with strh and strf, movi. */
#define HEADER_SIZE 224
#define MOVI_OFFSET 220

typedef struct {
    uint32_t fccType, fccHandler, dwFlags, dwCaps;
    uint16_t wPriority, wLanguage;
    uint32_t dwScale, dwRate, dwStart, dwLength, dwInitialFrames, dwSuggestedBufferSize, dwQuality, dwSampleSize;
    int32_t left, top, right, bottom;
    uint32_t dwEditCount, dwFormatChangeCount;
    uint16_t szName[64];
} AVISTREAMINFOW;

typedef struct {
    int32_t biSize, biWidth, biHeight;
    int16_t biPlanes, biBitCount;
    int32_t biCompression, biSizeImage, biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

typedef struct {
    uint32_t fccType, fccHandler, dwKeyFrameEvery, dwQuality, dwBytesPerSecond, dwFlags;
    void *lpFormat;
    uint32_t cbFormat;
    void *lpParms;
    uint32_t cbParms, dwInterleaveEvery;
} AVICOMPRESSOPTIONS;

typedef struct {
    FILE *file;
    AVISTREAMINFOW info;
    BITMAPINFOHEADER format;
    uint32_t *index; /* offset from 'movi' and size of each frame chunk */
    uint32_t frames, largest, handler;
} AviFile;

static AviFile files[MAX_FILES + 1];

static AviFile *lookup(intptr_t handle)
{
    return handle > 0 && handle <= MAX_FILES && files[handle].file ? &files[handle] : NULL;
}

static void put32(FILE *f, uint32_t v) { fwrite(&v, 4, 1, f); }
static void put16(FILE *f, uint16_t v) { fwrite(&v, 2, 1, f); }
static void chunk(FILE *f, const char *id, uint32_t size) { fwrite(id, 1, 4, f); put32(f, size); }
static void list(FILE *f, const char *type, uint32_t size) { chunk(f, "LIST", size); fwrite(type, 1, 4, f); }

void AVIFileInit(void) {}
void AVIFileExit(void) {}

/* szFile comes as UTF-16; the name is opened as UTF-8. */
int AVIFileOpenW(int32_t *ppfile, const uint16_t *szFile, int mode, int pclsidHandler)
{
    char name[4096];
    size_t n = 0;
    int h;
    for (; *szFile && n + 4 < sizeof name; szFile++) {
        uint32_t c = *szFile;
        if (c >= 0xD800 && c < 0xDC00 && szFile[1] >= 0xDC00 && szFile[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++szFile - 0xDC00);
        if (c < 0x80)
            name[n++] = (char)c;
        else if (c < 0x800)
            name[n++] = (char)(0xC0 | c >> 6), name[n++] = (char)(0x80 | (c & 0x3F));
        else if (c < 0x10000)
            name[n++] = (char)(0xE0 | c >> 12), name[n++] = (char)(0x80 | (c >> 6 & 0x3F)), name[n++] = (char)(0x80 | (c & 0x3F));
        else
            name[n++] = (char)(0xF0 | c >> 18), name[n++] = (char)(0x80 | (c >> 12 & 0x3F)),
            name[n++] = (char)(0x80 | (c >> 6 & 0x3F)), name[n++] = (char)(0x80 | (c & 0x3F));
    }
    name[n] = 0;
    for (h = 1; h <= MAX_FILES && files[h].file; h++)
        ;
    if (h > MAX_FILES || !(mode & OF_CREATE) || !(files[h].file = fopen(name, "wb")))
        return (int)AVIERR_FILEOPEN;
    fseek(files[h].file, HEADER_SIZE, SEEK_SET);
    *ppfile = h;
    return 0;
}

int AVIFileCreateStream(int pfile, intptr_t *ppavi, const AVISTREAMINFOW *psi)
{
    AviFile *avi = lookup(pfile);
    if (!avi)
        return (int)AVIERR_BADHANDLE;
    avi->info = *psi;
    *ppavi = pfile;
    return 0;
}

int AVIMakeCompressedStream(intptr_t *ppsCompressed, intptr_t psSource, const AVICOMPRESSOPTIONS *lpOptions, int pclsidHandler)
{
    AviFile *avi = lookup(psSource);
    if (!avi)
        return (int)AVIERR_BADHANDLE;
    if (lpOptions->fccHandler && lpOptions->fccHandler != FCC_DIB)
        return (int)AVIERR_NOCOMPRESSOR;
    avi->handler = lpOptions->fccHandler;
    *ppsCompressed = psSource;
    return 0;
}

int AVIStreamSetFormat(intptr_t pavi, int lPos, const BITMAPINFOHEADER *lpFormat, int cbFormat)
{
    AviFile *avi = lookup(pavi);
    if (!avi)
        return (int)AVIERR_BADHANDLE;
    memcpy(&avi->format, lpFormat, cbFormat < (int)sizeof avi->format ? cbFormat : sizeof avi->format);
    return 0;
}

/* plSampWritten and plBytesWritten come as 32-bit numbers, which can't hold a 64-bit pointer:
   they are taken as null and nothing is returned through them. */
int AVIStreamWrite(intptr_t pavi, int lStart, int lSamples, const void *lpBuffer, int cbBuffer,
                   int dwFlags, int plSampWritten, int plBytesWritten)
{
    AviFile *avi = lookup(pavi);
    uint32_t *index;
    if (!avi)
        return (int)AVIERR_BADHANDLE;
    if (!(index = realloc(avi->index, (avi->frames + 1) * 8)))
        return (int)AVIERR_FILEWRITE;
    avi->index = index;
    index[avi->frames * 2] = (uint32_t)(ftell(avi->file) - MOVI_OFFSET);
    index[avi->frames * 2 + 1] = (uint32_t)cbBuffer;
    chunk(avi->file, "00db", (uint32_t)cbBuffer);
    if (fwrite(lpBuffer, 1, cbBuffer, avi->file) != (size_t)cbBuffer || (cbBuffer & 1 && fputc(0, avi->file) == EOF))
        return (int)AVIERR_FILEWRITE;
    avi->frames++;
    if ((uint32_t)cbBuffer > avi->largest)
        avi->largest = (uint32_t)cbBuffer;
    return 0;
}

int AVIStreamRelease(intptr_t aviStream) { return 0; }

/* Finishes the file: the index after the frames, then the headers with the sizes and counts. */
int AVIFileRelease(int ppfile)
{
    AviFile *avi = lookup(ppfile);
    FILE *f;
    uint32_t i, movi_end, file_end, rate, scale;
    if (!avi)
        return 0;
    f = avi->file;
    movi_end = (uint32_t)ftell(f);
    chunk(f, "idx1", avi->frames * 16);
    for (i = 0; i < avi->frames; i++) {
        fwrite("00db", 1, 4, f);
        put32(f, AVIIF_KEYFRAME);
        put32(f, avi->index[i * 2]);
        put32(f, avi->index[i * 2 + 1]);
    }
    /* Without a format set, the frame size comes from the stream's rcFrame. */
    if (!avi->format.biSize) {
        avi->format.biSize = sizeof avi->format;
        avi->format.biWidth = avi->info.right - avi->info.left;
        avi->format.biHeight = avi->info.bottom - avi->info.top;
        avi->format.biPlanes = 1;
        avi->format.biBitCount = 24;
    }
    rate = avi->info.dwRate ? avi->info.dwRate : 1;
    scale = avi->info.dwScale ? avi->info.dwScale : 1;
    file_end = (uint32_t)ftell(f);
    fseek(f, 0, SEEK_SET);
    chunk(f, "RIFF", file_end - 8);
    fwrite("AVI ", 1, 4, f);
    list(f, "hdrl", 192);
    chunk(f, "avih", 56);
    put32(f, (uint32_t)(1000000ull * scale / rate));
    put32(f, (uint32_t)((uint64_t)avi->largest * rate / scale));
    put32(f, 0);
    put32(f, AVIF_HASINDEX);
    put32(f, avi->frames);
    put32(f, 0);
    put32(f, 1);
    put32(f, avi->largest);
    put32(f, (uint32_t)avi->format.biWidth);
    put32(f, (uint32_t)abs(avi->format.biHeight));
    for (i = 0; i < 4; i++)
        put32(f, 0);
    list(f, "strl", 116);
    chunk(f, "strh", 56);
    put32(f, avi->info.fccType);
    put32(f, avi->handler);
    put32(f, 0);
    put16(f, avi->info.wPriority);
    put16(f, avi->info.wLanguage);
    put32(f, 0);
    put32(f, scale);
    put32(f, rate);
    put32(f, 0);
    put32(f, avi->frames);
    put32(f, avi->largest);
    put32(f, avi->info.dwQuality);
    put32(f, 0);
    put16(f, 0);
    put16(f, 0);
    put16(f, (uint16_t)avi->format.biWidth);
    put16(f, (uint16_t)abs(avi->format.biHeight));
    chunk(f, "strf", sizeof avi->format);
    fwrite(&avi->format, sizeof avi->format, 1, f);
    list(f, "movi", movi_end - MOVI_OFFSET);
    i = ferror(f);
    fclose(f);
    free(avi->index);
    memset(avi, 0, sizeof *avi);
    return i ? (int)AVIERR_FILEWRITE : 0;
}

/* The one compressor there is: full frames, each a key frame. Returns TRUE, as for OK. */
int AVISaveOptions(intptr_t hwnd, int uiFlags, int nStreams, intptr_t *ppavi, AVICOMPRESSOPTIONS **plpOptions)
{
    int i;
    for (i = 0; i < nStreams; i++) {
        plpOptions[i]->fccHandler = FCC_DIB;
        plpOptions[i]->dwKeyFrameEvery = 1;
        plpOptions[i]->dwFlags |= AVICOMPRESSF_KEYFRAMES | AVICOMPRESSF_VALID;
    }
    return 1;
}

/* AVISaveOptions allocates no format or parameters, so there is nothing to free. */
int AVISaveOptionsFree(int nStreams, AVICOMPRESSOPTIONS **plpOptions) { return 0; }
