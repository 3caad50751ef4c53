/* Stand-in for user32.dll's SendMessage (Form1.vb's Declare), built into libuser32.so.
   There are no other windows to tell of the font change: it just returns. */
int SendMessage(int hWnd, unsigned int Msg, int wParam, int lParam)
{
    (void)hWnd; (void)Msg; (void)wParam; (void)lParam;
    return 0;
}
