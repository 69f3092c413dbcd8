/* Stand-in for the few functions of the Windows library user32.dll that the suite's jobs call
 * (Declare ... Lib "user32"), so that they run under Mono on X11, where no user32 exists. It is
 * not user32: there are no Win32 windows, carets or message queues here; Mono's WinForms draws
 * its own windows. Built as libuser32.so (see user32.targets) and copied beside the suite's
 * assemblies, where Mono finds it for "user32" and "user32.dll". */

#if defined(__i386__)
#define WINAPI __attribute__((stdcall))
#else
#define WINAPI
#endif

/* LockWindowUpdate(hwnd): turns drawing of a window off (hwnd) or back on (0) while it is being
 * filled. Mono's windows repaint when their controls change, so there is nothing to lock:
 * nonzero, success. */
int WINAPI LockWindowUpdate(int hwndLock)
{
    return 1;
}

/* GetInputState(): nonzero when mouse or keyboard messages wait in the thread's Win32 message
 * queue. There is no such queue here: 0, no input pending. */
int WINAPI GetInputState(void)
{
    return 0;
}

/* HideCaret(hwnd): hides the text caret of a window. Mono's text boxes draw their own caret, not
 * a Win32 one: nonzero, success. */
int WINAPI HideCaret(int hwnd)
{
    return 1;
}

/* ReleaseCapture(): gives back the mouse capture that a Win32 window of this thread holds. No
 * Win32 window holds one here (Mono's controls keep their own capture): nonzero, success. */
int WINAPI ReleaseCapture(void)
{
    return 1;
}

/* SendMessageA(hwnd, msg, wParam, lParam): hands a message to a Win32 window's procedure and
 * returns its answer. The handles here are Mono's, not Win32 windows, and no window procedure
 * answers: 0, as Windows answers for a handle that is no window. (The suite asks a tree view for
 * its tooltip window, TVM_GETTOOLTIPS; Mono's tree view has none, and 0 says so.) */
int WINAPI SendMessageA(int hwnd, unsigned int msg, int wParam, void *lParam)
{
    return 0;
}
