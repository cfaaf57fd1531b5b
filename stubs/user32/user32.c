/* Stand-in for the Windows user32/kernel32 entry points the viewer declares, on X11.
   Built as libuser32.so and libkernel32.so beside the program, where Mono finds them. */
#include <stdint.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/extensions/Xfixes.h>

static Display *anzeige;
static unsigned int zwischenablage;

static Display *verbinden(void) {
    if (!anzeige) {
        XInitThreads();
        anzeige = XOpenDisplay(NULL);
        if (!anzeige) return NULL;
        XFixesSelectSelectionInput(anzeige, DefaultRootWindow(anzeige), XInternAtom(anzeige, "CLIPBOARD", False),
            XFixesSetSelectionOwnerNotifyMask | XFixesSelectionWindowDestroyNotifyMask | XFixesSelectionClientCloseNotifyMask);
        /* A clipboard filled before the first call counts as one change. */
        zwischenablage = XGetSelectionOwner(anzeige, XInternAtom(anzeige, "CLIPBOARD", False)) != None;
    }
    return anzeige;
}

/* Counts the changes of the CLIPBOARD selection's owner, which every copy makes. */
unsigned int GetClipboardSequenceNumber(void) {
    if (!verbinden()) return 0;
    XSync(anzeige, False);
    while (XPending(anzeige)) { XEvent e; XNextEvent(anzeige, &e); zwischenablage++; }
    return zwischenablage;
}

/* Hooks raise no events here. */
void *SetWindowsHookEx(int art, void *haken, void *modul, unsigned int thread) { return (void *)1; }
int UnhookWindowsHookEx(void *haken) { return 1; }
intptr_t CallNextHookEx(void *haken, int code, intptr_t wParam, intptr_t lParam) { return 0; }
void *GetModuleHandle(const void *name) { return (void *)0x400000; }

/* Bit 15 set while the key is down; virtual keys of modifiers, digits and letters. */
short GetAsyncKeyState(int taste) {
    KeySym zeichen[2] = {0, 0};
    if (taste == 16) { zeichen[0] = XK_Shift_L; zeichen[1] = XK_Shift_R; }
    else if (taste == 17) { zeichen[0] = XK_Control_L; zeichen[1] = XK_Control_R; }
    else if (taste == 18) { zeichen[0] = XK_Alt_L; zeichen[1] = XK_Alt_R; }
    else if ((taste >= '0' && taste <= '9') || (taste >= 'A' && taste <= 'Z')) zeichen[0] = taste;
    if (!zeichen[0] || !verbinden()) return 0;
    char tasten[32];
    XQueryKeymap(anzeige, tasten);
    for (int i = 0; i < 2; i++) {
        KeyCode k = zeichen[i] ? XKeysymToKeycode(anzeige, zeichen[i]) : 0;
        if (k && (tasten[k / 8] & (1 << (k % 8)))) return (short)0x8000;
    }
    return 0;
}

/* Clears the rectangle (left, top, right, bottom; none: all) so the X server asks for its repaint. */
int InvalidateRect(unsigned long fenster, const int *bereich, int loeschen) {
    if (!verbinden()) return 0;
    if (bereich) XClearArea(anzeige, fenster, bereich[0], bereich[1], bereich[2] - bereich[0], bereich[3] - bereich[1], True);
    else XClearArea(anzeige, fenster, 0, 0, 0, 0, True);
    XFlush(anzeige);
    return 1;
}

/* The window that has the keyboard focus. */
unsigned long GetForegroundWindow(void) {
    Window fenster = 0; int art;
    if (verbinden()) XGetInputFocus(anzeige, &fenster, &art);
    return fenster;
}
