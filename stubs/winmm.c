/* Stand-in for Windows' winmm.dll, which can't be had here: one joystick (pad 0) whose state SetPad
   sets (the stand-in host's "pad" command and the tests call it), read by joyGetPosEx as
   GtaJoypad calls it. Built by stubs/ScriptHookDotNet.vbproj into libwinmm.so. */

typedef struct {
    int dwSize, dwFlags, dwXpos, dwYpos, dwZpos, dwRpos, dwUpos, dwVpos;
    int dwButtons, dwButtonNumber, dwPOV, dwReserved1, dwReserved2;
} JOYINFOEX;

/* A pad at rest: axes centred, hat centred, no button. */
static JOYINFOEX pad = { 0, 0, 32767, 32767, 32767, 32767, 32767, 32767, 0, 0, 65535, 0, 0 };

int joyGetPosEx(unsigned int id, JOYINFOEX *info)
{
    int size = info->dwSize, flags = info->dwFlags;
    if (id != 0)
        return 167; /* JOYERR_UNPLUGGED: only pad 0 is connected */
    *info = pad;
    info->dwSize = size;
    info->dwFlags = flags;
    return 0;
}

void SetPad(int buttons, int count, int pov, int x, int y)
{
    pad.dwButtons = buttons;
    pad.dwButtonNumber = count;
    pad.dwPOV = pov;
    pad.dwXpos = x;
    pad.dwYpos = y;
}
