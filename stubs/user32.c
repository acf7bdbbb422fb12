/* Stand-in for Windows' user32.dll under Mono (loaded as libuser32.so). Mono draws the windows,
   icons and cursors itself, so these calls only answer as Windows does when they succeed. */
#include <stdint.h>

static intptr_t cursor;

intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam) { return 0; }
int PostMessage(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam) { return 1; }
int SetWindowPos(intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, int flags) { return 1; }

intptr_t SetCursor(intptr_t c)
{
    intptr_t previous = cursor;
    cursor = c;
    return previous;
}
