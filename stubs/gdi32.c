/* Stand-in for gdi32.dll's DeleteObject, for Mono: it frees ScreenSnaperHelper.c's bitmaps. */
int GdipDisposeImage(void *image);

int DeleteObject(void *handle)
{
    return GdipDisposeImage(handle) == 0;
}
