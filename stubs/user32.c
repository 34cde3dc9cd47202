/* Stand-in for user32.dll, the Windows clipboard, built into libuser32.so where Mono looks for
   "user32.dll". The X clipboard carries a bitmap as image/bmp, read here through xclip.
   GetClipboardData(CF_DIB) drops the BMP file header and hands out the DIB's memory as a small
   handle, which GlobalLock and GlobalSize reach and CloseClipboard frees. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define CF_DIB 8
#define BMP_FILE_HEADER 14
#define HANDLES 16

static unsigned char *memory[HANDLES];
static int sizes[HANDLES];

int OpenClipboard(int hwnd)
{
    return 1;
}

int GetClipboardData(int format)
{
    unsigned char *bmp = NULL;
    size_t size = 0, n;
    FILE *xclip;
    int h;

    if (format != CF_DIB || !(xclip = popen("xclip -selection clipboard -t image/bmp -o 2>/dev/null", "r")))
        return 0;
    do {
        bmp = realloc(bmp, size + 65536);
        n = fread(bmp + size, 1, 65536, xclip);
        size += n;
    } while (n > 0);
    pclose(xclip);
    for (h = 0; h < HANDLES && memory[h]; h++)
        ;
    if (h == HANDLES || size <= BMP_FILE_HEADER || bmp[0] != 'B' || bmp[1] != 'M') {
        free(bmp);
        return 0;
    }
    memmove(bmp, bmp + BMP_FILE_HEADER, size - BMP_FILE_HEADER);
    memory[h] = bmp;
    sizes[h] = size - BMP_FILE_HEADER;
    return h + 1;
}

int CloseClipboard(void)
{
    int h;

    for (h = 0; h < HANDLES; h++) {
        free(memory[h]);
        memory[h] = NULL;
    }
    return 1;
}

void *GlobalLock(int hMem)
{
    return hMem > 0 && hMem <= HANDLES ? memory[hMem - 1] : NULL;
}

int GlobalSize(int hMem)
{
    return hMem > 0 && hMem <= HANDLES && memory[hMem - 1] ? sizes[hMem - 1] : 0;
}
