/*
 * Stand-in for the Windows "tools\MediaInfo.DLL" that NORRALIN's MediaInfo class
 * (NORRALIN/src/MediaInfo.vb) calls through P/Invoke.
 *
 * It exports the six functions the class declares and hands each call on to
 * Debian's libmediainfo.so.0, converting strings on the way:
 *  - string arguments: the VB Declares pass them as <MarshalAs(VBByRefStr)>
 *    ByRef. Mono (checked with 6.8) marshals those as UTF-8, whatever the
 *    Declare's CharSet, so they are read as UTF-8 here. Build with
 *    -DMEDIAINFO_ARGS_UTF16 to read UTF-16 instead (what Windows passes).
 *  - returned text: UTF-16 (the caller uses Marshal.PtrToStringUni), with the
 *    LF line ends of libmediainfo turned into the CR LF of the Windows DLL. It
 *    stays valid until the next call on the same handle.
 * libmediainfo on Linux itself speaks 4-byte wchar_t.
 *
 * The real library is loaded with dlopen(RTLD_LOCAL) and its functions taken
 * with dlsym: linking it directly would make our exported names call
 * themselves.
 *
 * Build: gcc -shared -fPIC -O2 -o MediaInfo.so MediaInfo.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <locale.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <wchar.h>

typedef uint16_t u16;

#define EXPORT __attribute__((visibility("default")))

/* The real library's functions. */
static void *(*real_new)(void);
static void (*real_delete)(void *);
static size_t (*real_open)(void *, const wchar_t *);
static void (*real_close)(void *);
static const wchar_t *(*real_inform)(void *, size_t);
static const wchar_t *(*real_option)(void *, const wchar_t *, const wchar_t *);

static int load_real(void)
{
    static int state; /* 0 not tried, 1 loaded, -1 failed */
    if (state)
        return state > 0;
    void *lib = dlopen("libmediainfo.so.0", RTLD_NOW | RTLD_LOCAL);
    if (lib) {
        real_new = (void *(*)(void))dlsym(lib, "MediaInfo_New");
        real_delete = (void (*)(void *))dlsym(lib, "MediaInfo_Delete");
        real_open = (size_t (*)(void *, const wchar_t *))dlsym(lib, "MediaInfo_Open");
        real_close = (void (*)(void *))dlsym(lib, "MediaInfo_Close");
        real_inform = (const wchar_t *(*)(void *, size_t))dlsym(lib, "MediaInfo_Inform");
        real_option = (const wchar_t *(*)(void *, const wchar_t *, const wchar_t *))
            dlsym(lib, "MediaInfo_Option");
    }
    state = (lib && real_new && real_delete && real_open && real_close &&
             real_inform && real_option) ? 1 : -1;
    return state > 0;
}

/* Our handle: the real one plus the buffer holding the last text returned. */
typedef struct {
    void *real;
    u16 *text;
} handle_t;

/* Used when a caller passes a NULL handle (static options). */
static u16 *static_text;

/* A UTF-8 LC_CTYPE, used with uselocale() so that only the calling thread is
 * affected: libmediainfo turns file names into bytes with the C library's
 * locale, and Mono names files in UTF-8, also under the plain "C" locale. */
static locale_t utf8_begin(void)
{
    locale_t utf8 = newlocale(LC_CTYPE_MASK, "C.UTF-8", (locale_t)0);
    return utf8 ? uselocale(utf8) : (locale_t)0;
}

static void utf8_end(locale_t old)
{
    if (old) {
        locale_t utf8 = uselocale(old);
        freelocale(utf8);
    }
}

#ifndef MEDIAINFO_ARGS_UTF16
/* UTF-8 -> newly allocated wchar_t string; NULL input gives "". */
static wchar_t *from_arg(const char *s)
{
    if (!s)
        s = "";
    size_t cap = strlen(s) + 1; /* never more wide chars than bytes */
    wchar_t *out = malloc(cap * sizeof(wchar_t));
    if (!out)
        return NULL;
    locale_t old = utf8_begin();
    size_t n = mbstowcs(out, s, cap);
    utf8_end(old);
    if (n == (size_t)-1) { /* not valid UTF-8: take the bytes as Latin-1 */
        for (n = 0; s[n]; n++)
            out[n] = (unsigned char)s[n];
    }
    out[n] = 0;
    return out;
}
typedef char arg_t;
#else
/* UTF-16 -> newly allocated wchar_t (UTF-32) string; NULL input gives "". */
static wchar_t *from_arg(const u16 *s)
{
    size_t n = 0;
    if (s)
        while (s[n])
            n++;
    wchar_t *out = malloc((n + 1) * sizeof(wchar_t));
    if (!out)
        return NULL;
    size_t j = 0;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c <= 0xDBFF && i + 1 < n &&
            s[i + 1] >= 0xDC00 && s[i + 1] <= 0xDFFF) {
            c = 0x10000 + ((c - 0xD800) << 10) + (s[i + 1] - 0xDC00);
            i++;
        }
        out[j++] = (wchar_t)c;
    }
    out[j] = 0;
    return out;
}
typedef u16 arg_t;
#endif

/* wchar_t text -> UTF-16 in *buf (replacing what was there), LF -> CR LF. */
static const u16 *to_utf16(const wchar_t *s, u16 **buf)
{
    size_t n = 0;
    if (s)
        for (const wchar_t *p = s; *p; p++)
            n += (*p == L'\n' || (uint32_t)*p > 0xFFFF) ? 2 : 1;
    u16 *out = malloc((n + 1) * sizeof(u16));
    if (!out)
        return NULL;
    size_t j = 0;
    if (s)
        for (const wchar_t *p = s; *p; p++) {
            uint32_t c = (uint32_t)*p;
            if (c == L'\n') {
                /* Keep an existing CR LF as it is. */
                if (p == s || p[-1] != L'\r')
                    out[j++] = '\r';
                out[j++] = '\n';
            } else if (c > 0xFFFF) {
                c -= 0x10000;
                out[j++] = (u16)(0xD800 + (c >> 10));
                out[j++] = (u16)(0xDC00 + (c & 0x3FF));
            } else {
                out[j++] = (u16)c;
            }
        }
    out[j] = 0;
    free(*buf);
    *buf = out;
    return out;
}

EXPORT void *MediaInfo_New(void)
{
    if (!load_real())
        return NULL;
    handle_t *h = calloc(1, sizeof *h);
    if (!h)
        return NULL;
    h->real = real_new();
    if (!h->real) {
        free(h);
        return NULL;
    }
    return h;
}

EXPORT void MediaInfo_Delete(void *handle)
{
    handle_t *h = handle;
    if (!h || !load_real())
        return;
    real_delete(h->real);
    free(h->text);
    free(h);
}

EXPORT size_t MediaInfo_Open(void *handle, const arg_t *name)
{
    handle_t *h = handle;
    if (!h || !load_real())
        return 0;
    wchar_t *w = from_arg(name);
    if (!w)
        return 0;
    locale_t old = utf8_begin();
    size_t r = real_open(h->real, w);
    utf8_end(old);
    free(w);
    return r;
}

EXPORT void MediaInfo_Close(void *handle)
{
    handle_t *h = handle;
    if (h && load_real())
        real_close(h->real);
}

EXPORT const u16 *MediaInfo_Inform(void *handle, size_t reserved)
{
    handle_t *h = handle;
    if (!h || !load_real())
        return NULL;
    return to_utf16(real_inform(h->real, reserved), &h->text);
}

EXPORT const u16 *MediaInfo_Option(void *handle, const arg_t *option, const arg_t *value)
{
    handle_t *h = handle;
    if (!load_real())
        return NULL;
    wchar_t *o = from_arg(option), *v = from_arg(value);
    const u16 *r = NULL;
    if (o && v)
        r = to_utf16(real_option(h ? h->real : NULL, o, v), h ? &h->text : &static_text);
    free(o);
    free(v);
    return r;
}
