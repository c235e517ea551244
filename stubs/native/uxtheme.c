/* Stand-in for SetWindowTheme of the Windows uxtheme.dll, which does not load here: the visual style of a
   window is left as the toolkit draws it, and S_OK (0) is returned as for a theme applied. Programs map
   uxtheme.dll's entry to this library with a dllmap. */
#include <stdint.h>

int SetWindowTheme(void *hwnd, const uint16_t *pszSubAppName, const uint16_t *pszSubIdList)
{
    (void)hwnd;
    (void)pszSubAppName;
    (void)pszSubIdList;
    return 0;
}
