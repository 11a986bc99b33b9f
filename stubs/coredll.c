/* Stand-in for the Windows CE device's coredll.dll: the functions of its window system, soft
   keyboard (SIP), sound and CryptoAPI that DigiWaiterPDA calls, built into libcoredll.so. The
   window functions are a plain stand-in that keeps the taskbar's state; the SIP keeps the state
   that SipShowIM last set; PlaySound succeeds with no sound device; the CryptoAPI functions do
   the real work through OpenSSL's libcrypto: an MD5 hash of the passphrase, an RC2 key derived
   from it, and RC2 block encryption (CBC, zero IV) with PKCS#5 padding. */
#define OPENSSL_SUPPRESS_DEPRECATED
#include <openssl/md5.h>
#include <openssl/rc2.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int BOOL;
typedef void *HANDLE;

#define CALG_MD5 0x8003
#define CALG_RC2 0x6602
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define NTE_BAD_DATA 0x80090005u
#define NTE_BAD_ALGID 0x80090008u
#define SIPF_ON 1

static __thread unsigned int last_error;
static int taskbar_visible = 1, taskbar_enabled = 1, sip_flags;
static HANDLE const taskbar = (HANDLE)0x7a5b;

static BOOL fail(unsigned int error) { last_error = error; return 0; }

/* Window system */
HANDLE FindWindow(const char *class_name, const char *window_name)
{
    (void)window_name;
    return class_name && strcmp(class_name, "HHTaskBar") == 0 ? taskbar : NULL;
}
HANDLE GetCapture(void) { return (HANDLE)0x7a5c; }
BOOL SetWindowPos(HANDLE hwnd, int after, int x, int y, int cx, int cy, int flags)
{
    (void)hwnd; (void)after; (void)x; (void)y; (void)cx; (void)cy; (void)flags;
    return 1;
}
/* Returns whether the window was visible before. */
HANDLE ShowWindow(HANDLE hwnd, int show)
{
    int was = taskbar_visible;
    if (hwnd == taskbar) taskbar_visible = show != 0;
    return (HANDLE)(intptr_t)was;
}
/* Returns whether the window was disabled before. */
BOOL EnableWindow(HANDLE hwnd, BOOL enable)
{
    int was_disabled = !taskbar_enabled;
    if (hwnd == taskbar) taskbar_enabled = enable != 0;
    return was_disabled;
}

/* Soft input panel */
typedef struct { int left, top, right, bottom; } RECT;
typedef struct {
    int cbSize, fdwFlags;
    RECT rcVisibleDesktop, rcSipRect;
    int dwImDataSize, pvImData;
} SIPINFO;

BOOL SipShowIM(int flags) { sip_flags = flags & SIPF_ON; return 1; }
BOOL SipGetInfo(SIPINFO *info)
{
    if (!info || info->cbSize != (int)sizeof(SIPINFO)) return fail(ERROR_INVALID_HANDLE);
    info->fdwFlags = sip_flags;
    return 1;
}

/* Sound: there is no sound device here. */
BOOL PlaySound(const void *sound, HANDLE module, int flags) { (void)sound; (void)module; (void)flags; return 1; }

/* CryptoAPI */
typedef struct { MD5_CTX md5; } HASH;
typedef struct { RC2_KEY rc2; } KEY;

BOOL CryptAcquireContext(HANDLE *prov, const char *container, const char *provider, int type, int flags)
{
    (void)container; (void)provider; (void)type; (void)flags;
    *prov = (HANDLE)0x7a5d;
    return 1;
}
BOOL CryptReleaseContext(HANDLE prov, int flags) { (void)prov; (void)flags; return 1; }

BOOL CryptCreateHash(HANDLE prov, int algid, HANDLE key, int flags, HANDLE *hash)
{
    (void)prov; (void)key; (void)flags;
    if (algid != CALG_MD5) return fail(NTE_BAD_ALGID);
    HASH *h = malloc(sizeof *h);
    MD5_Init(&h->md5);
    *hash = h;
    return 1;
}
BOOL CryptHashData(HANDLE hash, const unsigned char *data, int length, int flags)
{
    (void)flags;
    if (!hash) return fail(ERROR_INVALID_HANDLE);
    MD5_Update(&((HASH *)hash)->md5, data, (size_t)length);
    return 1;
}
/* The key length in bits is the upper word of flags; 0 takes the default of 40 bits. */
BOOL CryptDeriveKey(HANDLE prov, int algid, HANDLE hash, int flags, HANDLE *key)
{
    (void)prov;
    if (algid != CALG_RC2) return fail(NTE_BAD_ALGID);
    if (!hash) return fail(ERROR_INVALID_HANDLE);
    int bits = ((unsigned int)flags >> 16) ? (int)((unsigned int)flags >> 16) : 40;
    if (bits > 128) bits = 128;
    MD5_CTX copy = ((HASH *)hash)->md5;
    unsigned char digest[MD5_DIGEST_LENGTH];
    MD5_Final(digest, &copy);
    KEY *k = malloc(sizeof *k);
    RC2_set_key(&k->rc2, (bits + 7) / 8, digest, bits);
    *key = k;
    return 1;
}
BOOL CryptDestroyHash(HANDLE hash) { free(hash); return 1; }
BOOL CryptDestroyKey(HANDLE key) { free(key); return 1; }

/* With no buffer, *length becomes the padded length that the buffer must hold. */
BOOL CryptEncrypt(HANDLE key, HANDLE hash, BOOL final, int flags, unsigned char *data, int *length, int buffer_length)
{
    (void)hash; (void)flags;
    if (!key) return fail(ERROR_INVALID_HANDLE);
    int padded = final ? (*length / RC2_BLOCK + 1) * RC2_BLOCK : *length;
    if (!data) { *length = padded; return 1; }
    if (buffer_length < padded) { *length = padded; return fail(ERROR_MORE_DATA); }
    memset(data + *length, padded - *length, (size_t)(padded - *length));
    unsigned char iv[RC2_BLOCK] = {0};
    RC2_cbc_encrypt(data, data, padded, &((KEY *)key)->rc2, iv, RC2_ENCRYPT);
    *length = padded;
    return 1;
}
/* *length becomes the unpadded length; a wrong key shows as bad padding. */
BOOL CryptDecrypt(HANDLE key, HANDLE hash, BOOL final, int flags, unsigned char *data, int *length)
{
    (void)hash; (void)flags;
    if (!key) return fail(ERROR_INVALID_HANDLE);
    if (*length % RC2_BLOCK != 0 || (final && *length == 0)) return fail(NTE_BAD_DATA);
    unsigned char iv[RC2_BLOCK] = {0};
    RC2_cbc_encrypt(data, data, *length, &((KEY *)key)->rc2, iv, RC2_DECRYPT);
    if (!final) return 1;
    int pad = data[*length - 1];
    if (pad < 1 || pad > RC2_BLOCK) return fail(NTE_BAD_DATA);
    for (int i = 1; i <= pad; i++)
        if (data[*length - i] != pad) return fail(NTE_BAD_DATA);
    *length -= pad;
    return 1;
}

unsigned int GetLastError(void) { return last_error; }

int FormatMessage(int flags, const char *source, unsigned int id, int language, char *buffer, int size, void *args)
{
    (void)flags; (void)source; (void)language; (void)args;
    const char *text = id == NTE_BAD_DATA ? "Bad Data." : id == NTE_BAD_ALGID ? "Invalid algorithm specified."
                     : id == ERROR_MORE_DATA ? "More data is available." : id == ERROR_INVALID_HANDLE ? "The handle is invalid."
                     : "Unknown error.";
    return snprintf(buffer, (size_t)size, "%s", text);
}
