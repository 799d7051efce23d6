/* Stand-in for user32.dll on Linux/Mono: the entry points ParseHelpers.vb declares
 * (DllImport "user32") for its Escape-key check, and DestroyIcon that TranslateHelpers.vb
 * declares. There is no Windows desktop here, so no key is down and no window is in front.
 * Under Mono an HICON from Bitmap.GetHicon is a libgdiplus image, which DestroyIcon frees.
 * Built as libuser32.so beside the assemblies.
 * Integer parameters and results follow the managed declarations (32-bit). */
#include <dlfcn.h>
#include <stddef.h>

/* SHORT GetAsyncKeyState(int vKey): high bit set while the key is down. */
short GetAsyncKeyState(int vKey)
{
    (void)vKey;
    return 0;
}

/* HWND GetForegroundWindow(void): NULL when no window is in front. */
int GetForegroundWindow(void)
{
    return 0;
}

/* int GetWindowTextA(HWND, LPSTR, int): copies the title; no window gives "" and 0. */
int GetWindowTextA(int hWnd, char *lpString, int nMaxCount)
{
    (void)hWnd;
    if (lpString != NULL && nMaxCount > 0)
        lpString[0] = '\0';
    return 0;
}

/* BOOL DestroyIcon(HICON): frees the icon; nonzero when it was freed. */
int DestroyIcon(void *hIcon)
{
    void *gdiplus = dlopen("libgdiplus.so.0", RTLD_LAZY);
    int (*dispose)(void *) = gdiplus != NULL ? (int (*)(void *))dlsym(gdiplus, "GdipDisposeImage") : NULL;
    int ok = dispose != NULL && hIcon != NULL && dispose(hIcon) == 0;
    if (gdiplus != NULL)
        dlclose(gdiplus);
    return ok;
}
