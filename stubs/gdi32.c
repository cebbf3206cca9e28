/* Stand-in for gdi32.dll's DeleteObject, for Mono on X11: the handles that stubs/ScreenSnaperHelper.c
   hands out are libgdiplus bitmaps, so freeing one is disposing of that image. */
int GdipDisposeImage(void *image);

int DeleteObject(void *handle)
{
    return GdipDisposeImage(handle) == 0;
}
