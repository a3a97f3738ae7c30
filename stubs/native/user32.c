/* Stand-in for user32's SetFocus, which can't be had off Windows: it records the window handle
 * given and returns the one it held before. Built into libuser32.so. */
#include <stdint.h>

static intptr_t focused;

intptr_t SetFocus(intptr_t window)
{
    intptr_t previous = focused;
    focused = window;
    return previous;
}
