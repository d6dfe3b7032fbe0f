/* Stand-in for the crypt32.dll DPAPI calls of CloudSyncCli (Windows only): the protected data is a
   plain copy of the input, in memory that the caller frees with LocalFree (kernel32 stand-in). */
#include <stdlib.h>
#include <string.h>

typedef struct {
    unsigned int cbData;
    unsigned char *pbData;
} DATA_BLOB;

static int copy_blob(const DATA_BLOB *in, DATA_BLOB *out) {
    if (in == NULL || out == NULL) return 0;
    out->pbData = malloc(in->cbData > 0 ? in->cbData : 1);
    if (out->pbData == NULL) return 0;
    memcpy(out->pbData, in->pbData, in->cbData);
    out->cbData = in->cbData;
    return 1;
}

int CryptProtectData(const DATA_BLOB *in, const void *description, void *entropy, void *reserved, void *prompt, int flags, DATA_BLOB *out) {
    return copy_blob(in, out);
}

int CryptUnprotectData(const DATA_BLOB *in, void **description, void *entropy, void *reserved, void *prompt, int flags, DATA_BLOB *out) {
    return copy_blob(in, out);
}
