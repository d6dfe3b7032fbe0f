/* Stand-in for the user32.dll calls of FrmMain (Windows only). The caller's window with handle N is
   the file named N in the folder that WAHELPER_WINDOWS names: IsWindow is true when that file exists,
   and SendMessageW with WM_COPYDATA appends the UTF-16 text it carries to the file as a UTF-8 line. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

#define WM_COPYDATA 0x4A

typedef struct {
    void *dwData;
    int cbData;
    const uint16_t *lpData;
} COPYDATASTRUCT;

static int window_path(intptr_t hwnd, char *path, size_t size) {
    const char *folder = getenv("WAHELPER_WINDOWS");
    if (folder == NULL || hwnd == 0) return 0;
    snprintf(path, size, "%s/%lld", folder, (long long)hwnd);
    return 1;
}

int IsWindow(intptr_t hwnd) {
    char path[4096];
    return window_path(hwnd, path, sizeof path) && access(path, F_OK) == 0;
}

intptr_t SendMessageW(intptr_t hwnd, int message, intptr_t wparam, const COPYDATASTRUCT *data) {
    char path[4096];
    if (message != WM_COPYDATA || data == NULL || !window_path(hwnd, path, sizeof path)) return 0;
    FILE *file = fopen(path, "a");
    if (file == NULL) return 0;
    int count = data->cbData / 2;
    for (int i = 0; i < count && data->lpData[i] != 0; i++) {
        uint32_t c = data->lpData[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < count) c = 0x10000 + ((c - 0xD800) << 10) + (data->lpData[++i] - 0xDC00);
        if (c < 0x80) {
            fputc(c, file);
        } else if (c < 0x800) {
            fputc(0xC0 | c >> 6, file);
            fputc(0x80 | (c & 0x3F), file);
        } else if (c < 0x10000) {
            fputc(0xE0 | c >> 12, file);
            fputc(0x80 | (c >> 6 & 0x3F), file);
            fputc(0x80 | (c & 0x3F), file);
        } else {
            fputc(0xF0 | c >> 18, file);
            fputc(0x80 | (c >> 12 & 0x3F), file);
            fputc(0x80 | (c >> 6 & 0x3F), file);
            fputc(0x80 | (c & 0x3F), file);
        }
    }
    fputc('\n', file);
    fclose(file);
    return 1;
}
