/* Stand-in for the Windows calls of Form1.DesktopImage (user32: GetDesktopWindow, GetDC,
   ReleaseDC; gdi32: StretchBlt) where the desktop is the X display. Not the Windows API:
   a window is the X root window, its DC is that window, and the HDC handed to StretchBlt
   is the libgdiplus Graphics that Graphics.GetHdc gives. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>

typedef void GpGraphics;
typedef void GpImage;
int GdipReleaseDC(GpGraphics *graphics, void *hdc);
int GdipGetDC(GpGraphics *graphics, void **hdc);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, unsigned char *scan0, GpImage **bitmap);
int GdipDrawImageRectRectI(GpGraphics *graphics, GpImage *image, int dstx, int dsty, int dstwidth, int dstheight,
                           int srcx, int srcy, int srcwidth, int srcheight, int srcUnit, void *attributes, void *callback, void *data);
int GdipDisposeImage(GpImage *image);

#define PixelFormat32bppARGB 0x26200A
#define UnitPixel 2

static Display *display;

int GetDesktopWindow(void)
{
    if (!display)
        display = XOpenDisplay(NULL);
    return display ? (int)DefaultRootWindow(display) : 0;
}

int GetDC(int hwnd)
{
    return hwnd;
}

int ReleaseDC(int hwnd, int hdc)
{
    return 1;
}

int StretchBlt(void *hdc, int x, int y, int width, int height, int hSrcDC, int xSrc, int ySrc, int srcWidth, int srcHeight, int rop)
{
    XImage *image;
    GpImage *bitmap;
    int i;

    if (!display || !hSrcDC)
        return 0;
    image = XGetImage(display, (Window)hSrcDC, xSrc, ySrc, srcWidth, srcHeight, AllPlanes, ZPixmap);
    if (!image)
        return 0;
    for (i = 3; i < image->bytes_per_line * image->height; i += 4)
        image->data[i] = (char)0xFF;
    GdipCreateBitmapFromScan0(srcWidth, srcHeight, image->bytes_per_line, PixelFormat32bppARGB, (unsigned char *)image->data, &bitmap);
    GdipReleaseDC(hdc, hdc);
    GdipDrawImageRectRectI(hdc, bitmap, x, y, width, height, 0, 0, srcWidth, srcHeight, UnitPixel, 0, 0, 0);
    GdipGetDC(hdc, &hdc);
    GdipDisposeImage(bitmap);
    XDestroyImage(image);
    return 1;
}
