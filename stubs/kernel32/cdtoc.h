/* The stand-in CD drives, shared by the kernel32 and winmm stand-ins.
   The folder named by the setting CDROM_DISCS (an environment variable) holds one file per drive,
   <LETTER>.toc. The file lists the disc's track starts and then its lead-out, in frames (75 a
   second, counted from the disc's start as freedb counts them), separated by blanks. An empty
   file is a drive with no disc. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>

#define CD_FRAMES_PER_SECOND 75
#define CD_MAX_ENTRIES 100

/* The number of entries read (tracks + lead-out), or -1 when there is no such drive. */
static int cd_read_toc(int letter, long *frames)
{
    const char *dir = getenv("CDROM_DISCS");
    char path[4096];
    int count = 0;
    if (!dir || !isalpha(letter))
        return -1;
    snprintf(path, sizeof path, "%s/%c.toc", dir, toupper(letter));
    FILE *f = fopen(path, "r");
    if (!f)
        return -1;
    while (count < CD_MAX_ENTRIES && fscanf(f, "%ld", &frames[count]) == 1)
        count++;
    fclose(f);
    return count;
}
