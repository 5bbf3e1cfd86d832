/*
 * STAND-IN for the Windows DLL AdvAPI32, built with gcc as libAdvAPI32.so beside the exe, where
 * Mono finds it for `Lib "AdvAPI32.dll"`. It holds only the CryptoAPI functions that HashFile
 * calls, and only their MD5 hashing, which it hands on to OpenSSL's libcrypto. Handles are
 * small numbers, since the callers keep them in Integers; a provider has no state here, and
 * a container name of "" or none is taken as no name.
 */
#include <stdint.h>
#include <string.h>
#include <openssl/evp.h>

#define CALG_MD5 0x8003
#define HP_HASHVAL 2
#define MD5_SIZE 16
#define MAX_HASHES 64

static EVP_MD_CTX *hashes[MAX_HASHES];
static int finished[MAX_HASHES];
static unsigned char values[MAX_HASHES][MD5_SIZE];

static int valid(intptr_t hash)
{
    return hash > 0 && hash < MAX_HASHES && hashes[hash];
}

int CryptAcquireContextA(intptr_t *provider, const char *container, const char *provider_name,
                         unsigned provider_type, unsigned flags)
{
    (void)container;
    (void)provider_name;
    (void)provider_type;
    (void)flags;
    if (!provider)
        return 0;
    *provider = 1;
    return 1;
}

int CryptReleaseContext(intptr_t provider, unsigned flags)
{
    (void)flags;
    return provider == 1;
}

int CryptCreateHash(intptr_t provider, int algorithm, intptr_t key, unsigned flags,
                    intptr_t *hash)
{
    intptr_t i;

    (void)key;
    (void)flags;
    if (provider != 1 || algorithm != CALG_MD5 || !hash)
        return 0;
    for (i = 1; i < MAX_HASHES; i++) {
        if (!hashes[i]) {
            hashes[i] = EVP_MD_CTX_new();
            if (!hashes[i] || !EVP_DigestInit_ex(hashes[i], EVP_md5(), NULL)) {
                EVP_MD_CTX_free(hashes[i]);
                hashes[i] = NULL;
                return 0;
            }
            finished[i] = 0;
            *hash = i;
            return 1;
        }
    }
    return 0;
}

int CryptHashData(intptr_t hash, const unsigned char *data, int length, unsigned flags)
{
    (void)flags;
    if (!valid(hash) || finished[hash] || length < 0 || (length > 0 && !data))
        return 0;
    return EVP_DigestUpdate(hashes[hash], data, (size_t)length);
}

/* With no buffer it tells the size; the first read of the value ends the hash, as on Windows. */
int CryptGetHashParam(intptr_t hash, unsigned param, unsigned char *data, int *length,
                      unsigned flags)
{
    (void)flags;
    if (!valid(hash) || param != HP_HASHVAL || !length)
        return 0;
    if (!data) {
        *length = MD5_SIZE;
        return 1;
    }
    if (*length < MD5_SIZE) {
        *length = MD5_SIZE;
        return 0;
    }
    if (!finished[hash]) {
        if (!EVP_DigestFinal_ex(hashes[hash], values[hash], NULL))
            return 0;
        finished[hash] = 1;
    }
    memcpy(data, values[hash], MD5_SIZE);
    *length = MD5_SIZE;
    return 1;
}

int CryptDestroyHash(intptr_t hash)
{
    if (!valid(hash))
        return 0;
    EVP_MD_CTX_free(hashes[hash]);
    hashes[hash] = NULL;
    return 1;
}
