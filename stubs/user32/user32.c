/* Stand-in for user32's ShowWindow, which Mono has no window system for: CardIDConsole.exe hides
   and restores its console window with it. The build compiles this into libuser32.so beside the
   exe, off Windows only. There is no console window to show or hide, so the window was not
   visible before the call. */
int ShowWindow(void *window, int command)
{
    return 0;
}
