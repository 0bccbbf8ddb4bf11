/*
 * Stand-in for DalbeBex.DLL, the program's own native helper (a Windows CE DLL that
 * cannot be had here). Built as libDalbeBex.so; DalbeBex.exe.config maps the names.
 * Only the entry points the VB code declares:
 *   Module1.vb                     Version() As Byte                                  -> 1
 *   Deflate2.vb                    compress / uncompress(dest() As Byte, ByRef destLen As Integer,
 *                                      src() As Byte, srcLen As Integer) As Integer      (zlib format)
 *   Hash/Tiger/DLL/TigerTreeDLL.VB tiger_thunk(str() As Byte, ByRef Length As Int64, res() As Byte)
 *                                  tt_init_thunk(ByRef ctx As IntPtr), tt_deinit_thunk(ByRef ctx),
 *                                  tt_update_thunk(ctx, buffer() As Byte, len As Integer),
 *                                  tt_digest_thunk(ctx, s() As Byte)
 * zlib and librhash do the work (original Tiger/192 with 0x01 padding, the THEX Tiger tree).
 * The exported compress/uncompress share zlib's names, so zlib is reached through
 * compress2/uncompress2, which keeps these two from calling themselves.
 */
#include <stdint.h>
#include <stddef.h>
#include <pthread.h>
/* zlib.h declares compress/uncompress with 64-bit lengths; hide those declarations. */
#define compress zlib_compress_unused
#define uncompress zlib_uncompress_unused
#include <zlib.h>
#undef compress
#undef uncompress
#include <rhash.h>

#define EXPORT __attribute__((visibility("default")))

static pthread_once_t rhash_once = PTHREAD_ONCE_INIT;
static void rhash_start(void) { rhash_library_init(); }

EXPORT unsigned char Version(void) { return 1; }

/* zlib's uLongf is 64-bit here; the VB side passes a 32-bit length by reference. */
EXPORT int compress(unsigned char *dest, int32_t *destLen, const unsigned char *src, int32_t srcLen)
{
    uLongf len;
    int rc;
    if (destLen == NULL || *destLen < 0 || srcLen < 0) return Z_STREAM_ERROR;
    len = (uLongf)*destLen;
    rc = compress2(dest, &len, src, (uLong)srcLen, Z_DEFAULT_COMPRESSION);
    if (rc == Z_OK) *destLen = (int32_t)len;
    return rc;
}

EXPORT int uncompress(unsigned char *dest, int32_t *destLen, const unsigned char *src, int32_t srcLen)
{
    uLongf len;
    uLong slen = (uLong)srcLen;
    int rc;
    if (destLen == NULL || *destLen < 0 || srcLen < 0) return Z_STREAM_ERROR;
    len = (uLongf)*destLen;
    rc = uncompress2(dest, &len, src, &slen);
    if (rc == Z_OK) *destLen = (int32_t)len;
    return rc;
}

/* One Tiger/192 digest of Length bytes into the 24-byte res. */
EXPORT void tiger_thunk(const unsigned char *str, int64_t *Length, unsigned char *res)
{
    pthread_once(&rhash_once, rhash_start);
    rhash_msg(RHASH_TIGER, str, Length ? (size_t)*Length : 0, res);
}

/* The context is an rhash handle kept in the caller's IntPtr. */
EXPORT void tt_init_thunk(void **ctx)
{
    pthread_once(&rhash_once, rhash_start);
    if (ctx) *ctx = rhash_init(RHASH_TTH);
}

EXPORT void tt_deinit_thunk(void **ctx)
{
    if (ctx && *ctx) {
        rhash_free((rhash)*ctx);
        *ctx = NULL;
    }
}

EXPORT void tt_update_thunk(void *ctx, const unsigned char *buffer, int32_t len)
{
    if (ctx && buffer && len > 0) rhash_update((rhash)ctx, buffer, (size_t)len);
}

/* Root of the tree, 24 bytes; the context is left finished (Reset makes a new one). */
EXPORT void tt_digest_thunk(void *ctx, unsigned char *s)
{
    if (ctx && s) rhash_final((rhash)ctx, s);
}
