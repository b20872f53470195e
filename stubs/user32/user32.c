/*
 * Stands in for Windows' user32.dll GetKeyState, which Mono on Linux lacks.
 *
 * StatusBarPanelEx (LogisticControls/src/Logistic.vb) asks GetKeyState for Caps Lock (20),
 * Num Lock (144) and Insert (45) on every Application.Idle and counts any non-zero answer as on.
 * LogisticControls.dll.config maps user32.dll to this library for Mono.
 *
 * The answer comes from the X keyboard, in Windows' form: bit 0 (toggled) from the locked
 * Caps Lock and Num Lock modifiers, bit 15 (held down) from the keys pressed now. X keeps no
 * Insert toggle, so Insert answers only whether it is held. Other keys, or no X display, give 0.
 */
#include <X11/Xlib.h>
#include <X11/XKBlib.h>
#include <X11/keysym.h>

static Display *dpy;

short GetKeyState(int vk)
{
    KeySym sym;
    KeyCode kc;
    XkbStateRec st;
    char keys[32];
    short state = 0;

    switch (vk) {
    case 0x14: sym = XK_Caps_Lock; break;
    case 0x90: sym = XK_Num_Lock; break;
    case 0x2D: sym = XK_Insert; break;
    default: return 0;
    }
    if (!dpy && !(dpy = XOpenDisplay(NULL)))
        return 0;
    if (vk != 0x2D && XkbGetState(dpy, XkbUseCoreKbd, &st) == Success
        && (st.locked_mods & XkbKeysymToModifiers(dpy, sym)))
        state |= 1;
    kc = XKeysymToKeycode(dpy, sym);
    XQueryKeymap(dpy, keys);
    if (kc && (keys[kc / 8] & (1 << (kc % 8))))
        state |= (short)0x8000;
    return state;
}
