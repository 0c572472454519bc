/* Stand-in for Windows' kernel32 volume calls and the pendrive (a device).
   A root "X:\" stands for the folder in the environment variable DRIVE_X; any other root is that
   folder itself. Its file .volume holds the serial in hexadecimal on the first line, the label on
   the second; a folder without it is a volume that cannot be read. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static int volume(const char *root, char *path, char *serial, char *label) {
    char name[8] = "DRIVE_X";
    const char *folder = root;
    if (strlen(root) == 3 && root[1] == ':' && root[2] == '\\') {
        name[6] = root[0];
        folder = getenv(name);
        if (folder == NULL) return 0;
    }
    snprintf(path, 4096, "%s/.volume", folder);
    FILE *f = fopen(path, "r");
    if (f == NULL) return 0;
    serial[0] = label[0] = '\0';
    if (fgets(serial, 256, f)) fgets(label, 256, f);
    fclose(f);
    serial[strcspn(serial, "\r\n")] = '\0';
    return 1;
}

int GetVolumeInformationA(const char *root, char *volumeName, unsigned volumeNameSize,
                          unsigned *serialNumber, unsigned *maxComponentLength, unsigned *flags,
                          char *fileSystemName, unsigned fileSystemNameSize) {
    char path[4096], serial[256], label[256];
    if (!volume(root, path, serial, label)) return 0;
    if (serialNumber != NULL) *serialNumber = (unsigned)strtoul(serial, NULL, 16);
    return 1;
}

int SetVolumeLabelA(const char *root, const char *volumeName) {
    char path[4096], serial[256], label[256];
    if (!volume(root, path, serial, label)) return 0;
    FILE *f = fopen(path, "w");
    if (f == NULL) return 0;
    fprintf(f, "%s\n%s\n", serial, volumeName);
    fclose(f);
    return 1;
}
