/* Stand-in for Windows' winmm.dll (a sound device not to be had here): PlaySoundA and
   mciSendStringA play nothing and answer success. Built into libwinmm.so beside Isla.exe. */
int PlaySoundA(const char *name, int module, int flags) { return 1; }
int mciSendStringA(const char *command, char *ret, int retLength, int callback)
{
    if (ret && retLength > 0) ret[0] = 0;
    return 0;
}
