/* Stand-in for newdev.dll, the device installation library of Windows (UpdateDriverForPlugAndPlayDevicesW), for Mono:
   a program's .config maps newdev.dll to this library (<dllmap dll="newdev.dll" target="libnewdev.so" />).
   The devices present are the hardware IDs in the environment variable DEVICE_HARDWARE_IDS (separated by ';');
   the driver store is the folder DRIVER_STORE_DIR. Installing copies the INF into the store as oemN.inf.
   Failures are reported like the real call: FALSE and the last error (errno, which Mono hands to GetLastWin32Error). */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_PARAMETER 87
#define ERROR_NO_SUCH_DEVINST ((int)0xE000020B)

/* UTF-16 (as Mono marshals CharSet.Unicode) to UTF-8 */
static char *utf8(const uint16_t *s)
{
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *p = out;
    for (size_t i = 0; i < n; i++) {
        uint16_t c = s[i];
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = (char)(0xC0 | (c >> 6)); *p++ = (char)(0x80 | (c & 0x3F)); }
        else { *p++ = (char)(0xE0 | (c >> 12)); *p++ = (char)(0x80 | ((c >> 6) & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    }
    *p = 0;
    return out;
}

static int device_present(const char *hardwareId)
{
    const char *ids = getenv("DEVICE_HARDWARE_IDS");
    if (!ids) return 0;
    char *copy = strdup(ids), *save = NULL;
    int found = 0;
    for (char *id = strtok_r(copy, ";", &save); id && !found; id = strtok_r(NULL, ";", &save))
        found = strcasecmp(id, hardwareId) == 0;
    free(copy);
    return found;
}

static int copy_to_store(const char *infPath)
{
    const char *store = getenv("DRIVER_STORE_DIR");
    if (!store) return ERROR_FILE_NOT_FOUND;
    char target[4096];
    FILE *out = NULL;
    for (int n = 0; !out && n < 10000; n++) {
        snprintf(target, sizeof target, "%s/oem%d.inf", store, n);
        out = fopen(target, "wx");
        if (!out && errno != EEXIST) return ERROR_FILE_NOT_FOUND;
    }
    FILE *in = fopen(infPath, "rb");
    if (!in || !out) { if (in) fclose(in); if (out) fclose(out); return ERROR_FILE_NOT_FOUND; }
    char buf[8192];
    size_t r;
    while ((r = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, r, out);
    fclose(in);
    fclose(out);
    return 0;
}

int UpdateDriverForPlugAndPlayDevicesW(void *hwndParent, const uint16_t *hardwareId, const uint16_t *fullInfPath,
                                       uint32_t installFlags, int *rebootRequired)
{
    (void)hwndParent;
    (void)installFlags;
    if (!hardwareId || !fullInfPath) { errno = ERROR_INVALID_PARAMETER; return 0; }
    char *id = utf8(hardwareId), *inf = utf8(fullInfPath);
    int error = 0;
    FILE *f = fopen(inf, "rb");
    if (!f) error = ERROR_FILE_NOT_FOUND;
    else {
        fclose(f);
        if (!device_present(id)) error = ERROR_NO_SUCH_DEVINST;
        else error = copy_to_store(inf);
    }
    free(id);
    free(inf);
    if (rebootRequired) *rebootRequired = 0;
    errno = error;
    return error == 0;
}
