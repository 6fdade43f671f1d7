/* Stand-in for user32.dll: the class name of a window. */
#include <stdio.h>

int GetClassNameA(int hwnd, char *name, int max)
{
    int len = snprintf(name, max, "WindowsForms10.Window.8.app.%x", hwnd);
    return len < max ? len : max - 1;
}
