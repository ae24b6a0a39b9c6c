/* Stand-in for user32.dll's GetAsyncKeyState, built as libuser32.so for Mono. It answers from the
 * keyboard state of the X display that DISPLAY names, for the Windows key codes that OnTimer polls
 * only: the high bit is set while the key is down, and 0 is returned for any other key, or when no
 * display can be opened. */
#include <pthread.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/XF86keysym.h>

short GetAsyncKeyState(int vKey)
{
    KeySym keys[2] = {NoSymbol, NoSymbol};
    if (vKey == 18) { keys[0] = XK_Alt_L; keys[1] = XK_Alt_R; }
    else if (vKey >= 97 && vKey <= 105) keys[0] = XK_KP_1 + (vKey - 97);
    else if (vKey == 176) keys[0] = XF86XK_AudioNext;
    else if (vKey == 177) keys[0] = XF86XK_AudioPrev;
    else if (vKey == 178) keys[0] = XF86XK_AudioStop;
    else if (vKey == 179) keys[0] = XF86XK_AudioPlay;
    if (keys[0] == NoSymbol) return 0;

    /* One connection, kept open: the X server resets when its last client leaves. The timer's
     * ticks may overlap, so it is used by one call at a time. */
    static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
    static Display *d;
    short result = 0;
    pthread_mutex_lock(&lock);
    if (!d) d = XOpenDisplay(NULL);
    if (d) {
        while (XPending(d)) { /* a key mapping changed since the last call */
            XEvent e;
            XNextEvent(d, &e);
            if (e.type == MappingNotify) XRefreshKeyboardMapping(&e.xmapping);
        }
        char state[32];
        XQueryKeymap(d, state);
        for (int i = 0; i < 2 && keys[i] != NoSymbol; i++) {
            KeyCode k = XKeysymToKeycode(d, keys[i]);
            if (k && (state[k / 8] & (1 << (k % 8)))) result = (short)0x8000;
        }
    }
    pthread_mutex_unlock(&lock);
    return result;
}
