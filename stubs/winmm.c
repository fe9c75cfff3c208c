/* Stand-in for Windows' winmm.dll (the joystick and sound device), built as libwinmm.so beside
 * the exe. joyGetPos reads "x y buttons" from the file named by WINMM_JOYSTICK; PlaySound only
 * reports the path it was given. */
#include <stdio.h>
#include <stdlib.h>

typedef struct { unsigned int wXpos, wYpos, wZpos, wButtons; } JOYINFO;

#define JOYERR_UNPLUGGED 167

unsigned int joyGetPos(unsigned int id, JOYINFO *info)
{
    const char *path = getenv("WINMM_JOYSTICK");
    FILE *f;
    int ok;
    (void)id;
    if (path == NULL || (f = fopen(path, "r")) == NULL)
        return JOYERR_UNPLUGGED;
    info->wZpos = 0;
    ok = fscanf(f, "%u %u %u", &info->wXpos, &info->wYpos, &info->wButtons) == 3;
    fclose(f);
    return ok ? 0 : JOYERR_UNPLUGGED;
}

int PlaySound(const char *sound, void *module, unsigned int flags)
{
    (void)module;
    (void)flags;
    fprintf(stderr, "PlaySound %s\n", sound ? sound : "");
    return 1;
}
