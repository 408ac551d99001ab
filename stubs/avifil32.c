/* Stand-in for Windows' avifil32.dll (the AVIFile API), built as libavifil32.so for Mono.
 * Only the functions that Avi.vb calls, with the argument types its Declares pass (Integer is
 * int32_t, a ByRef is a pointer). It reads and writes real RIFF files: AVI files are created,
 * read, and opened read-write to add streams; WAV files are read as one audio stream.
 * "DIB " (or 0) stores 24-bit frames as given; "msvc", Microsoft Video 1, is encoded and
 * decoded by FFmpeg's libavcodec. AVISaveOptions shows no dialog and answers as if cancelled.
 * Handles are small integers, never reused; a call on an unknown handle returns an error. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <libavcodec/avcodec.h>

#define AVIERR(n) ((int32_t)(0x80044000u + (n)))
#define E_UNSUPPORTED AVIERR(101)
#define E_BADFORMAT AVIERR(102)
#define E_MEMORY AVIERR(103)
#define E_BADHANDLE AVIERR(108)
#define E_FILEWRITE AVIERR(110)
#define E_FILEOPEN AVIERR(111)
#define E_NOCOMPRESSOR AVIERR(113)
#define E_READONLY AVIERR(114)
#define E_NODATA AVIERR(115)

#define FCC(a, b, c, d) ((uint32_t)(a) | ((uint32_t)(b) << 8) | ((uint32_t)(c) << 16) | ((uint32_t)(d) << 24))
#define OF_WRITE 0x1
#define OF_READWRITE 0x2
#define OF_CREATE 0x1000
#define KEYFRAME 0x10
#define RESERVED 4096 /* a new file keeps this many bytes for its headers, before the movi list */
#define MAXSTREAMS 16

typedef struct { /* AVISTREAMINFOA up to szName, as the VB STREAMINFO lays it out */
    uint32_t fccType, fccHandler, dwFlags, dwCaps;
    uint16_t wPriority, wLanguage;
    uint32_t dwScale, dwRate, dwStart, dwLength, dwInitialFrames, dwSuggestedBufferSize, dwQuality, dwSampleSize;
    int32_t left, top, right, bottom;
    uint32_t dwEditCount, dwFormatChangeCount;
    char szName[64];
} Info;

typedef struct { int32_t biSize, biWidth, biHeight; int16_t biPlanes, biBitCount; uint32_t biCompression, biSizeImage;
                 int32_t biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant; } Bih;

typedef struct { int64_t off; uint32_t size, flags; } Chunk;

typedef struct {
    Info info;
    uint8_t *fmt; int32_t fmtlen;
    Chunk *chunks; int n, cap;
    int64_t bytes;
} Stream;

typedef struct {
    FILE *fp; int writable, dirty, refs;
    int64_t movi; /* offset of the 'movi' fourcc */
    int64_t end;  /* where the next chunk goes: the end of the movi list */
    Stream *s[MAXSTREAMS]; int ns;
} File;

enum { T_FILE = 1, T_STREAM, T_COMPRESSED, T_FRAME };
typedef struct {
    int type; File *f; Stream *s;
    AVCodecContext *codec; AVFrame *frame; AVPacket *pkt;
    int w, h, stride, next; /* frame size in the stream's format; next frame the decoder would give */
    uint8_t *dib;
} Obj;

static Obj **tab;
static int ntab = 1;

static int32_t add_obj(int type, File *f, Stream *s) {
    Obj **t = realloc(tab, sizeof(Obj *) * (ntab + 1));
    Obj *o = calloc(1, sizeof(Obj));
    if (!t || !o) { free(o); if (t) tab = t; return 0; }
    tab = t; o->type = type; o->f = f; o->s = s;
    if (f) f->refs++;
    tab[ntab] = o;
    return ntab++;
}

static Obj *get(int32_t h, int type) {
    if (h <= 0 || h >= ntab || !tab[h]) return NULL;
    if (type && tab[h]->type != type) return NULL;
    return tab[h];
}

static Stream *stream_of(int32_t h) {
    Obj *o = get(h, 0);
    return o && (o->type == T_STREAM || o->type == T_COMPRESSED) ? o->s : NULL;
}

/* Samples: as many as the header says or the writes gave for sample-size streams, else chunks. */
static int32_t length(Stream *s) {
    return s->info.dwSampleSize ? (int32_t)s->info.dwLength : s->n;
}

static int read_at(File *f, int64_t off, void *p, size_t n) {
    return fseeko(f->fp, off, SEEK_SET) == 0 && fread(p, 1, n, f->fp) == n;
}

static void add_chunk(Stream *s, int64_t off, uint32_t size, uint32_t flags) {
    if (s->n == s->cap) {
        s->cap = s->cap ? s->cap * 2 : 256;
        s->chunks = realloc(s->chunks, sizeof(Chunk) * s->cap);
    }
    s->chunks[s->n++] = (Chunk){ off, size, flags };
    s->bytes += size;
}

static Stream *new_stream(File *f) {
    if (f->ns == MAXSTREAMS) return NULL;
    return f->s[f->ns++] = calloc(1, sizeof(Stream));
}

static void set_format(Stream *s, const void *p, int32_t n) {
    free(s->fmt);
    s->fmt = malloc(n > 0 ? n : 1);
    memcpy(s->fmt, p, n > 0 ? n : 0);
    s->fmtlen = n > 0 ? n : 0;
}

/* The stream number of a chunk id such as "00dc", or -1. */
static int stream_no(uint32_t id) {
    int a = (id & 0xff) - '0', b = ((id >> 8) & 0xff) - '0';
    return a >= 0 && a <= 9 && b >= 0 && b <= 9 ? a * 10 + b : -1;
}

/* Walks the chunks of an AVI between pos and end: stream headers, formats, movi data, index. */
static void walk(File *f, int64_t pos, int64_t end, int in_movi, int *seen) {
    uint32_t ck[3];
    while (pos + 8 <= end && read_at(f, pos, ck, 8)) {
        if (ck[0] == FCC('L', 'I', 'S', 'T') && read_at(f, pos + 8, &ck[2], 4)) {
            int movi = ck[2] == FCC('m', 'o', 'v', 'i');
            if (movi) { f->movi = pos + 8; f->end = pos + 8 + ck[1]; }
            walk(f, pos + 12, pos + 8 + ck[1], in_movi || movi, seen);
        } else if (ck[0] == FCC('s', 't', 'r', 'h') && ck[1] >= 56) {
            uint32_t d[14]; Stream *s = new_stream(f);
            if (s && read_at(f, pos + 8, d, 56)) {
                int16_t *rc = (int16_t *)&d[12];
                s->info.fccType = d[0]; s->info.fccHandler = d[1]; s->info.dwFlags = d[2];
                s->info.wPriority = d[3] & 0xffff; s->info.wLanguage = d[3] >> 16;
                s->info.dwInitialFrames = d[4]; s->info.dwScale = d[5]; s->info.dwRate = d[6];
                s->info.dwStart = d[7]; s->info.dwLength = d[8]; s->info.dwSuggestedBufferSize = d[9];
                s->info.dwQuality = d[10]; s->info.dwSampleSize = d[11];
                s->info.left = rc[0]; s->info.top = rc[1]; s->info.right = rc[2]; s->info.bottom = rc[3];
            }
        } else if (ck[0] == FCC('s', 't', 'r', 'f') && f->ns) {
            uint8_t *p = malloc(ck[1] ? ck[1] : 1);
            if (p && read_at(f, pos + 8, p, ck[1])) set_format(f->s[f->ns - 1], p, ck[1]);
            free(p);
        } else if (in_movi && stream_no(ck[0]) >= 0 && stream_no(ck[0]) < f->ns) {
            add_chunk(f->s[stream_no(ck[0])], pos + 8, ck[1], KEYFRAME);
        } else if (ck[0] == FCC('i', 'd', 'x', '1')) { /* the index holds the key-frame flags */
            uint32_t e[4];
            for (uint32_t i = 0; i + 16 <= ck[1] && read_at(f, pos + 8 + i, e, 16); i += 16) {
                int n = stream_no(e[0]);
                if (n >= 0 && n < f->ns && seen[n] < f->s[n]->n) f->s[n]->chunks[seen[n]++].flags = e[1];
            }
        }
        pos += 8 + (int64_t)ck[1] + (ck[1] & 1);
    }
}

static int parse(File *f) {
    uint32_t h[3], ck[2];
    int seen[MAXSTREAMS] = { 0 };
    if (!read_at(f, 0, h, 12) || h[0] != FCC('R', 'I', 'F', 'F')) return E_BADFORMAT;
    if (h[2] == FCC('A', 'V', 'I', ' ')) {
        walk(f, 12, 8 + (int64_t)h[1], 0, seen);
        return f->movi ? 0 : E_BADFORMAT;
    }
    if (h[2] != FCC('W', 'A', 'V', 'E')) return E_BADFORMAT;
    Stream *s = new_stream(f);
    for (int64_t pos = 12; read_at(f, pos, ck, 8); pos += 8 + (int64_t)ck[1] + (ck[1] & 1)) {
        if (ck[0] == FCC('f', 'm', 't', ' ') && ck[1] >= 16) {
            uint8_t *p = malloc(ck[1]);
            if (read_at(f, pos + 8, p, ck[1])) set_format(s, p, ck[1]);
            free(p);
        } else if (ck[0] == FCC('d', 'a', 't', 'a')) {
            add_chunk(s, pos + 8, ck[1], KEYFRAME);
        }
    }
    if (!s->fmt || !s->n) return E_BADFORMAT;
    uint16_t align; uint32_t avg;
    memcpy(&avg, s->fmt + 8, 4); memcpy(&align, s->fmt + 12, 2);
    if (!align) return E_BADFORMAT;
    s->info.fccType = FCC('a', 'u', 'd', 's');
    s->info.dwScale = s->info.dwSampleSize = align;
    s->info.dwRate = avg;
    s->info.dwLength = (uint32_t)(s->bytes / align);
    f->writable = 0; /* streams are only added to AVI files */
    return 0;
}

static uint32_t chunk_id(int n, Stream *s) {
    uint32_t id = ('0' + n / 10) | (('0' + n % 10) << 8);
    if (s->info.fccType == FCC('a', 'u', 'd', 's')) return id | FCC(0, 0, 'w', 'b');
    if (s->fmtlen >= 20 && ((Bih *)s->fmt)->biCompression == 0) return id | FCC(0, 0, 'd', 'b');
    return id | FCC(0, 0, 'd', 'c');
}

static int put(File *f, int n, const void *p, uint32_t size, uint32_t flags) {
    uint32_t ck[2] = { chunk_id(n, f->s[n]), size };
    if (fseeko(f->fp, f->end, SEEK_SET) != 0 || fwrite(ck, 4, 2, f->fp) != 2 ||
        fwrite(p, 1, size, f->fp) != size || ((size & 1) && fputc(0, f->fp) == EOF))
        return E_FILEWRITE;
    add_chunk(f->s[n], f->end + 8, size, flags);
    f->end += 8 + (int64_t)size + (size & 1);
    f->dirty = 1;
    fflush(f->fp); /* the file grows while recording */
    return 0;
}

static int stream_index(File *f, Stream *s) {
    for (int i = 0; i < f->ns; i++) if (f->s[i] == s) return i;
    return -1;
}

static int by_offset(const void *a, const void *b) {
    int64_t x = ((const int64_t *)a)[0], y = ((const int64_t *)b)[0];
    return x < y ? -1 : x > y;
}

static void put32(uint8_t **p, uint32_t v) { memcpy(*p, &v, 4); *p += 4; }

/* Writes the index after the movi list and the headers into the room before it. */
static int finish(File *f) {
    int total = 0, k = 0;
    for (int i = 0; i < f->ns; i++) total += f->s[i]->n;
    int64_t (*e)[3] = malloc(sizeof(*e) * (total + 1));
    for (int i = 0; i < f->ns; i++)
        for (int j = 0; j < f->s[i]->n; j++, k++) {
            e[k][0] = f->s[i]->chunks[j].off; e[k][1] = i; e[k][2] = f->s[i]->chunks[j].size;
        }
    qsort(e, total, sizeof(*e), by_offset);
    uint32_t ck[2] = { FCC('i', 'd', 'x', '1'), (uint32_t)total * 16 };
    fseeko(f->fp, f->end, SEEK_SET);
    fwrite(ck, 4, 2, f->fp);
    int seen[MAXSTREAMS] = { 0 };
    for (k = 0; k < total; k++) {
        Stream *s = f->s[e[k][1]];
        uint32_t row[4] = { chunk_id((int)e[k][1], s), s->chunks[seen[e[k][1]]++].flags,
                            (uint32_t)(e[k][0] - 8 - f->movi), (uint32_t)e[k][2] };
        fwrite(row, 4, 4, f->fp);
    }
    free(e);
    int64_t file_end = f->end + 8 + (int64_t)total * 16;

    uint8_t hdr[RESERVED], *p = hdr;
    int64_t room = f->movi - 8 - 12;
    Stream *v = NULL;
    uint32_t maxbuf = 0;
    for (int i = 0; i < f->ns; i++) {
        if (!v && f->s[i]->info.fccType == FCC('v', 'i', 'd', 's')) v = f->s[i];
        if (f->s[i]->info.dwSuggestedBufferSize > maxbuf) maxbuf = f->s[i]->info.dwSuggestedBufferSize;
    }
    int hlen = 12 + 64;
    for (int i = 0; i < f->ns; i++) hlen += 12 + 64 + 8 + f->s[i]->fmtlen + (f->s[i]->fmtlen & 1);
    if (hlen + 8 > RESERVED || hlen > room || (hlen < room && room - hlen < 8)) return E_FILEWRITE;
    put32(&p, FCC('L', 'I', 'S', 'T')); put32(&p, hlen - 8); put32(&p, FCC('h', 'd', 'r', 'l'));
    put32(&p, FCC('a', 'v', 'i', 'h')); put32(&p, 56);
    put32(&p, v && v->info.dwRate ? (uint32_t)(1000000.0 * v->info.dwScale / v->info.dwRate) : 0);
    put32(&p, 0); put32(&p, 0); put32(&p, 0x10 /* has index */);
    put32(&p, v ? v->n : 0); put32(&p, 0); put32(&p, f->ns); put32(&p, maxbuf);
    put32(&p, v ? v->info.right - v->info.left : 0); put32(&p, v ? v->info.bottom - v->info.top : 0);
    memset(p, 0, 16); p += 16;
    for (int i = 0; i < f->ns; i++) {
        Stream *s = f->s[i];
        Info *in = &s->info;
        int16_t rc[4] = { in->left, in->top, in->right, in->bottom };
        put32(&p, FCC('L', 'I', 'S', 'T')); put32(&p, 4 + 64 + 8 + s->fmtlen + (s->fmtlen & 1));
        put32(&p, FCC('s', 't', 'r', 'l'));
        put32(&p, FCC('s', 't', 'r', 'h')); put32(&p, 56);
        put32(&p, in->fccType); put32(&p, in->fccHandler); put32(&p, in->dwFlags);
        put32(&p, in->wPriority | (uint32_t)in->wLanguage << 16); put32(&p, in->dwInitialFrames);
        put32(&p, in->dwScale); put32(&p, in->dwRate); put32(&p, in->dwStart); put32(&p, length(s));
        put32(&p, in->dwSuggestedBufferSize); put32(&p, in->dwQuality); put32(&p, in->dwSampleSize);
        memcpy(p, rc, 8); p += 8;
        put32(&p, FCC('s', 't', 'r', 'f')); put32(&p, s->fmtlen);
        memcpy(p, s->fmt, s->fmtlen); p += s->fmtlen;
        if (s->fmtlen & 1) *p++ = 0;
    }
    if (hlen < room) { put32(&p, FCC('J', 'U', 'N', 'K')); put32(&p, (uint32_t)(room - hlen - 8)); }
    uint32_t movi_size = (uint32_t)(f->end - f->movi), riff_size = (uint32_t)(file_end - 8);
    if (fseeko(f->fp, 12, SEEK_SET) != 0 || fwrite(hdr, 1, p - hdr, f->fp) != (size_t)(p - hdr)) return E_FILEWRITE;
    fseeko(f->fp, f->movi - 4, SEEK_SET); fwrite(&movi_size, 4, 1, f->fp);
    fseeko(f->fp, 4, SEEK_SET); fwrite(&riff_size, 4, 1, f->fp);
    fflush(f->fp);
    return ftruncate(fileno(f->fp), file_end) == 0 ? 0 : E_FILEWRITE;
}

static void unref(File *f) {
    if (--f->refs > 0) return;
    if (f->writable && f->dirty) finish(f);
    fclose(f->fp);
    for (int i = 0; i < f->ns; i++) { free(f->s[i]->fmt); free(f->s[i]->chunks); free(f->s[i]); }
    free(f);
}

static void release(int32_t h) {
    Obj *o = tab[h];
    tab[h] = NULL;
    avcodec_free_context(&o->codec);
    av_frame_free(&o->frame);
    av_packet_free(&o->pkt);
    free(o->dib);
    if (o->f) unref(o->f);
    free(o);
}

void AVIFileInit(void) {}
void AVIFileExit(void) {}

int32_t AVIFileOpen(int32_t *ppfile, const char *name, int32_t mode, int32_t clsid) {
    File *f = calloc(1, sizeof(File));
    *ppfile = 0;
    if (!f) return E_MEMORY;
    f->fp = fopen(name, (mode & OF_CREATE) ? "w+b" : (mode & (OF_WRITE | OF_READWRITE)) ? "r+b" : "rb");
    if (!f->fp) { free(f); return E_FILEOPEN; }
    f->writable = (mode & (OF_WRITE | OF_READWRITE | OF_CREATE)) != 0;
    int r = 0;
    if (mode & OF_CREATE) {
        uint32_t head[5] = { FCC('R', 'I', 'F', 'F'), RESERVED + 4, FCC('A', 'V', 'I', ' '), FCC('J', 'U', 'N', 'K'), RESERVED - 20 };
        uint32_t movi[3] = { FCC('L', 'I', 'S', 'T'), 4, FCC('m', 'o', 'v', 'i') };
        if (fwrite(head, 4, 5, f->fp) != 5 || fseeko(f->fp, RESERVED, SEEK_SET) != 0 || fwrite(movi, 4, 3, f->fp) != 3)
            r = E_FILEWRITE;
        f->movi = RESERVED + 8;
        f->end = RESERVED + 12;
        fflush(f->fp);
    } else {
        r = parse(f);
    }
    f->refs = 0;
    if (r == 0 && !(*ppfile = add_obj(T_FILE, f, NULL))) r = E_MEMORY;
    if (r != 0) { f->refs = 1; f->dirty = 0; unref(f); }
    return r;
}

int32_t AVIFileCreateStreamA(int32_t pfile, int32_t *ppavi, const Info *psi) {
    Obj *o = get(pfile, T_FILE);
    *ppavi = 0;
    if (!o) return E_BADHANDLE;
    if (!o->f->writable) return E_READONLY;
    Stream *s = new_stream(o->f);
    if (!s) return E_UNSUPPORTED;
    s->info = *psi;
    s->info.dwLength = 0; /* a new stream is as long as what is written to it */
    o->f->dirty = 1;
    *ppavi = add_obj(T_STREAM, o->f, s);
    return 0;
}

int32_t AVIFileGetStream(int32_t pfile, int32_t *ppavi, int32_t type, int32_t n) {
    Obj *o = get(pfile, T_FILE);
    *ppavi = 0;
    if (!o) return E_BADHANDLE;
    for (int i = 0; i < o->f->ns; i++)
        if ((type == 0 || o->f->s[i]->info.fccType == (uint32_t)type) && n-- == 0) {
            *ppavi = add_obj(T_STREAM, o->f, o->f->s[i]);
            return 0;
        }
    return E_NODATA;
}

/* opts: the eleven Integers of Avi.COMPRESSOPTIONS; fccHandler is the second. */
int32_t AVIMakeCompressedStream(int32_t *ppcomp, int32_t src, const int32_t *opts, int32_t clsid) {
    Obj *o = get(src, T_STREAM);
    *ppcomp = 0;
    if (!o) return E_BADHANDLE;
    uint32_t handler = (uint32_t)opts[1];
    int msvc = handler == FCC('m', 's', 'v', 'c') || handler == FCC('M', 'S', 'V', 'C');
    if (!msvc && handler != 0 && handler != FCC('D', 'I', 'B', ' ')) return E_NOCOMPRESSOR;
    if (msvc) o->s->info.fccHandler = handler;
    *ppcomp = add_obj(T_COMPRESSED, o->f, o->s);
    if (msvc) tab[*ppcomp]->codec = avcodec_alloc_context3(avcodec_find_encoder(AV_CODEC_ID_MSVIDEO1));
    return 0;
}

int32_t AVIStreamSetFormat(int32_t pavi, int32_t pos, const void *fmt, int32_t cb) {
    Obj *o = get(pavi, 0);
    if (!o || (o->type != T_STREAM && o->type != T_COMPRESSED)) return E_BADHANDLE;
    if (!o->f->writable) return E_READONLY;
    if (!o->codec) { set_format(o->s, fmt, cb); o->f->dirty = 1; return 0; }
    /* Microsoft Video 1 codes 4x4 blocks: the encoder takes the top-left whole blocks, and a
     * decoder of the full size leaves the last rows and columns of a frame not divisible by 4. */
    Bih in = { 0 };
    memcpy(&in, fmt, cb < (int32_t)sizeof in ? cb : (int32_t)sizeof in);
    if (in.biBitCount != 24 || in.biCompression != 0 || in.biWidth < 4 || in.biHeight < 4) return E_BADFORMAT;
    o->w = in.biWidth; o->h = in.biHeight; o->stride = (o->w * 3 + 3) & ~3;
    o->codec->width = o->w & ~3;
    o->codec->height = o->h & ~3;
    o->codec->pix_fmt = AV_PIX_FMT_RGB555;
    o->codec->time_base = (AVRational){ o->s->info.dwScale ? o->s->info.dwScale : 1, o->s->info.dwRate ? o->s->info.dwRate : 10 };
    if (avcodec_open2(o->codec, o->codec->codec, NULL) < 0) return E_NOCOMPRESSOR;
    o->frame = av_frame_alloc();
    o->pkt = av_packet_alloc();
    o->frame->format = AV_PIX_FMT_RGB555;
    o->frame->width = o->codec->width;
    o->frame->height = o->codec->height;
    if (av_frame_get_buffer(o->frame, 0) < 0) return E_MEMORY;
    Bih out = in;
    out.biBitCount = 16;
    out.biCompression = FCC('M', 'S', 'V', 'C');
    out.biSizeImage = o->w * o->h * 2;
    set_format(o->s, &out, sizeof out);
    o->f->dirty = 1;
    return 0;
}

/* The Declare passes lpBuffer as IntPtr and the two counts ByRef. */
int32_t AVIStreamWrite(int32_t pavi, int32_t start, int32_t samples, const uint8_t *buf, int32_t cb, int32_t flags,
                       int32_t *written, int32_t *bytes) {
    Obj *o = get(pavi, 0);
    if (!o || (o->type != T_STREAM && o->type != T_COMPRESSED)) return E_BADHANDLE;
    if (!o->f->writable) return E_READONLY;
    int n = stream_index(o->f, o->s), r;
    if (written) *written = samples;
    if (bytes) *bytes = cb;
    if (o->type == T_STREAM) {
        if ((r = put(o->f, n, buf, cb, flags)) == 0) o->s->info.dwLength += samples;
        return r;
    }
    if (!o->codec) return put(o->f, n, buf, cb, KEYFRAME);
    if (!o->frame) return E_BADFORMAT;
    if (cb < o->stride * o->h) return E_BADFORMAT;
    if (av_frame_make_writable(o->frame) < 0) return E_MEMORY;
    for (int y = 0; y < o->frame->height; y++) { /* bottom-up BGR24 in, top-down RGB555 out */
        const uint8_t *src = buf + (int64_t)(o->h - 1 - y) * o->stride;
        uint16_t *dst = (uint16_t *)(o->frame->data[0] + (int64_t)y * o->frame->linesize[0]);
        for (int x = 0; x < o->frame->width; x++, src += 3)
            dst[x] = (uint16_t)((src[2] >> 3) << 10 | (src[1] >> 3) << 5 | src[0] >> 3);
    }
    o->frame->pts = o->next++;
    if (avcodec_send_frame(o->codec, o->frame) < 0) return E_BADFORMAT;
    while ((r = avcodec_receive_packet(o->codec, o->pkt)) == 0) {
        r = put(o->f, n, o->pkt->data, o->pkt->size, (o->pkt->flags & AV_PKT_FLAG_KEY) ? KEYFRAME : 0);
        av_packet_unref(o->pkt);
        if (r) return r;
    }
    return 0;
}

int32_t AVIStreamInfo(int32_t pavi, Info *psi, int32_t size) {
    Stream *s = stream_of(pavi);
    if (!s) return E_BADHANDLE;
    Info in = s->info;
    in.dwLength = length(s);
    memcpy(psi, &in, size < (int32_t)sizeof in ? size : (int32_t)sizeof in);
    return 0;
}

int32_t AVIStreamStart(int32_t pavi) {
    Stream *s = stream_of(pavi);
    return s ? (int32_t)s->info.dwStart : -1;
}

int32_t AVIStreamLength(int32_t pavi) {
    Stream *s = stream_of(pavi);
    return s ? length(s) : -1;
}

int32_t AVIStreamReadFormat(int32_t pavi, int32_t pos, void *fmt, int32_t *cb) {
    Stream *s = stream_of(pavi);
    if (!s) return E_BADHANDLE;
    if (fmt) memcpy(fmt, s->fmt, *cb < s->fmtlen ? *cb : s->fmtlen);
    *cb = s->fmtlen;
    return 0;
}

/* Reads samples (bytes of sample-size streams, whole chunks of video) from start on. The two
 * last arguments are passed by value by the Declare, and are ignored. */
int32_t AVIStreamRead(int32_t pavi, int32_t start, int32_t samples, uint8_t *buf, int32_t cb, int32_t plBytes, int32_t plSamples) {
    Obj *o = get(pavi, T_STREAM);
    if (!o) return E_BADHANDLE;
    Stream *s = o->s;
    if (!s->info.dwSampleSize) {
        if (start < 0 || start >= s->n) return E_NODATA;
        Chunk *c = &s->chunks[start];
        return read_at(o->f, c->off, buf, c->size < (uint32_t)cb ? c->size : (uint32_t)cb) ? 0 : E_NODATA;
    }
    int64_t pos = (int64_t)start * s->info.dwSampleSize, want = (int64_t)samples * s->info.dwSampleSize;
    if (want > cb) want = cb;
    for (int i = 0; i < s->n && want > 0; i++) {
        Chunk *c = &s->chunks[i];
        if (pos >= c->size) { pos -= c->size; continue; }
        int64_t n = c->size - pos < want ? c->size - pos : want;
        if (!read_at(o->f, c->off + pos, buf, n)) return E_NODATA;
        buf += n; want -= n; pos = 0;
    }
    return 0;
}

int32_t AVIStreamGetFrameOpen(int32_t pavi, const void *wanted) {
    Obj *src = get(pavi, T_STREAM);
    if (!src || src->s->fmtlen < 40) return 0;
    Bih *b = (Bih *)src->s->fmt;
    int raw = b->biCompression == 0 && b->biBitCount == 24;
    int msvc = b->biBitCount == 16 && (b->biCompression == FCC('M', 'S', 'V', 'C') || b->biCompression == FCC('m', 's', 'v', 'c') ||
                                       b->biCompression == FCC('C', 'R', 'A', 'M'));
    if ((!raw && !msvc) || b->biWidth <= 0 || b->biHeight <= 0) return 0;
    int32_t h = add_obj(T_FRAME, src->f, src->s);
    Obj *o = get(h, T_FRAME);
    if (!o) return 0;
    o->w = b->biWidth; o->h = b->biHeight; o->stride = (o->w * 3 + 3) & ~3;
    o->dib = calloc(1, 40 + (size_t)o->stride * o->h + 4);
    if (msvc) {
        o->codec = avcodec_alloc_context3(avcodec_find_decoder(AV_CODEC_ID_MSVIDEO1));
        o->codec->width = o->w; o->codec->height = o->h;
        o->codec->bits_per_coded_sample = 16;
        o->frame = av_frame_alloc();
        o->pkt = av_packet_alloc();
        if (avcodec_open2(o->codec, o->codec->codec, NULL) < 0) { release(h); return 0; }
    }
    return h;
}

/* Returns a packed DIB: a BITMAPINFOHEADER, then 24-bit bottom-up rows. */
void *AVIStreamGetFrame(int32_t pframe, int32_t pos) {
    Obj *o = get(pframe, T_FRAME);
    if (!o || pos < 0 || pos >= o->s->n) return NULL;
    Bih *b = (Bih *)o->dib;
    uint8_t *bits = o->dib + 40;
    *b = (Bih){ 40, o->w, o->h, 1, 24, 0, (uint32_t)(o->stride * o->h), 0, 0, 0, 0 };
    if (!o->codec) {
        Chunk *c = &o->s->chunks[pos];
        uint32_t n = c->size < b->biSizeImage ? c->size : b->biSizeImage;
        return read_at(o->f, c->off, bits, n) ? o->dib : NULL;
    }
    if (pos < o->next) { /* decode again from the key frame at or before pos */
        avcodec_flush_buffers(o->codec);
        for (o->next = pos; o->next > 0 && !(o->s->chunks[o->next].flags & KEYFRAME); o->next--) {}
    }
    for (; o->next <= pos; o->next++) {
        Chunk *c = &o->s->chunks[o->next];
        if (!c->size) continue;
        if (av_new_packet(o->pkt, c->size) < 0 || !read_at(o->f, c->off, o->pkt->data, c->size)) return NULL;
        int r = avcodec_send_packet(o->codec, o->pkt);
        av_packet_unref(o->pkt);
        if (r < 0) return NULL;
        av_frame_unref(o->frame);
        if (avcodec_receive_frame(o->codec, o->frame) < 0) return NULL;
    }
    if (!o->frame->data[0] || o->frame->format != AV_PIX_FMT_RGB555) return NULL;
    for (int y = 0; y < o->h && y < o->frame->height; y++) {
        const uint16_t *src = (const uint16_t *)(o->frame->data[0] + (int64_t)y * o->frame->linesize[0]);
        uint8_t *dst = bits + (int64_t)(o->h - 1 - y) * o->stride;
        for (int x = 0; x < o->w && x < o->frame->width; x++, dst += 3) {
            int r = (src[x] >> 10) & 31, g = (src[x] >> 5) & 31, bl = src[x] & 31;
            dst[0] = (uint8_t)(bl << 3 | bl >> 2); dst[1] = (uint8_t)(g << 3 | g >> 2); dst[2] = (uint8_t)(r << 3 | r >> 2);
        }
    }
    return o->dib;
}

int32_t AVIStreamGetFrameClose(int32_t pframe) {
    if (!get(pframe, T_FRAME)) return E_BADHANDLE;
    release(pframe);
    return 0;
}

int32_t AVIStreamRelease(int32_t pavi) {
    if (!stream_of(pavi)) return E_BADHANDLE;
    release(pavi);
    return 0;
}

int32_t AVIFileRelease(int32_t pfile) {
    if (!get(pfile, T_FILE)) return E_BADHANDLE;
    release(pfile);
    return 0;
}

/* The compression dialog: shows nothing, writes nothing, and answers as if cancelled. */
int32_t AVISaveOptions(int32_t hwnd, int32_t flags, int32_t nstreams, int32_t *ppavi, int32_t *ppoptions) {
    return 0;
}
