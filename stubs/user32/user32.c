/* Stand-in for user32's GetAsyncKeyState, which Mono lacks: it answers from the X server's
   key state (XQueryKeymap on $DISPLAY, e.g. Xvfb). A key that is down gives 0x8000, else 0.
   Built as libuser32.so beside the assembly that declares Lib "user32". */
#include <X11/Xlib.h>
#include <X11/keysym.h>

static int down(Display *d, const char *keys, KeySym sym)
{
    KeyCode code = XKeysymToKeycode(d, sym);
    return code && (keys[code / 8] & (1 << (code % 8)));
}

int GetAsyncKeyState(int vKey)
{
    static Display *d;
    char keys[32];
    KeySym sym = NoSymbol, sym2 = NoSymbol;

    if (vKey >= 0x41 && vKey <= 0x5A) sym = XK_a + (vKey - 0x41);        /* A-Z */
    else if (vKey >= 0x30 && vKey <= 0x39) sym = XK_0 + (vKey - 0x30);   /* 0-9 */
    else if (vKey >= 0x60 && vKey <= 0x69) sym = XK_KP_0 + (vKey - 0x60); /* numpad 0-9 */
    else if (vKey >= 0x70 && vKey <= 0x87) sym = XK_F1 + (vKey - 0x70);  /* F1-F24 */
    else if (vKey == 0x10) { sym = XK_Shift_L; sym2 = XK_Shift_R; }
    else if (vKey == 0x11) { sym = XK_Control_L; sym2 = XK_Control_R; }
    else if (vKey == 0x12) { sym = XK_Alt_L; sym2 = XK_Alt_R; }
    if (sym == NoSymbol) return 0;
    if (!d && !(d = XOpenDisplay(NULL))) return 0;
    XQueryKeymap(d, keys);
    return down(d, keys, sym) || (sym2 != NoSymbol && down(d, keys, sym2)) ? 0x8000 : 0;
}
