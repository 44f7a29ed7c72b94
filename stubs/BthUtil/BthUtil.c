/* Stand-in for BthUtil.dll, the Windows CE Bluetooth radio utility: it keeps the radio mode
 * (0 off, 1 connectable, 2 discoverable) for the process; the radio starts off. Built as
 * libBthUtil.so beside SiteFID_Monitor.exe, which maps BthUtil.dll to it (App.config dllmap). */

static int radio_mode = 0;

int BthGetMode(int *mode)
{
    if (mode == 0)
        return 87; /* ERROR_INVALID_PARAMETER */
    *mode = radio_mode;
    return 0;
}

int BthSetMode(int mode)
{
    if (mode < 0 || mode > 2)
        return 87;
    radio_mode = mode;
    return 0;
}
