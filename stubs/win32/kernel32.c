/* Stand-in for the kernel32.dll call of CloudSyncCli (Windows only): LocalFree frees what the
   crypt32 stand-in allocated. */
#include <stdlib.h>

void *LocalFree(void *memory) {
    free(memory);
    return NULL;
}
