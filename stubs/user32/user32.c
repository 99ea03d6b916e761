/*
 * Stand-in for user32's PeekMessage under Mono, where there is no user32. The programs' idle
 * loops (005 Form1.AppIsIdle, 002 N3DViewer) draw while PeekMessage finds no message. This
 * stand-in cannot see Mono's own message queue, so it answers "no message" and "a message" by
 * turns: each idle loop draws once and then hands back to the WinForms pump, which raises
 * Application.Idle again when it has nothing else to do.
 */
static int waiting = 1;

int PeekMessageA(void *msg, void *hwnd, int filterMin, int filterMax, int flags)
{
    waiting = !waiting;
    return waiting;
}
