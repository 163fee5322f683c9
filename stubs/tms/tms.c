/*
 * Stand-in for tms.dll, the licence server's Windows client that renvaBex's Win32 class binds.
 * Built as libtms.so, which Mono's DllImport("tms.dll") finds in the program's folder. As a
 * licence server's stand-in it always refuses: it calls no network, accepts no key, and every
 * call returns false. tms_GetLastMsg gives the refusal as a comma-separated UTF-16 row that fits
 * both of ProductLicense's readers: status, expiry, options and source in fields 0 to 3, the
 * reason in field 4. tms_GetDeviceID gives an id made from this machine's machine-id or name.
 */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>

static const char *refusal = "Refused,,,Licence server stand-in,The licence server refuses every licence";
static uint16_t message[256];
static uint16_t device_id[32];

/* Copies an ASCII text into a UTF-16 buffer, as PtrToStringUni reads it. */
static const uint16_t *utf16(uint16_t *buffer, size_t size, const char *text)
{
    size_t i;
    for (i = 0; i + 1 < size && text[i]; i++)
        buffer[i] = (unsigned char)text[i];
    buffer[i] = 0;
    return buffer;
}

static int refuse(void)
{
    utf16(message, sizeof message / sizeof *message, refusal);
    return 0;
}

int tms_GetStatus(const void *url, const void *auth_key, const void *prod_id, const void *prod_ver, const void *lic_key, const void *lic_file) { return refuse(); }
int tms_Uninstall(const void *url, const void *prod_id, const void *lic_key) { return refuse(); }
int tms_CloseApp(const void *url, const void *prod_id, const void *lic_key) { return refuse(); }
int tms_SetInfo(const void *url, const void *prod_id, const void *info1, const void *info2, const void *info3) { return refuse(); }
int tms_GetInfo(const void *url, const void *prod_id) { return refuse(); }
int tms_SendFeedback(const void *url, const void *prod_id, const void *name, const void *email, const void *feedback) { return refuse(); }
int tms_GetProdVer(const void *url, const void *prod_id) { return refuse(); }
int tms_GetAPIVer(const void *url) { return refuse(); }
int tms_Decrypt(const void *auth_key, const void *lic_file) { return refuse(); }

const uint16_t *tms_GetLastMsg(void) { return message; }

/* A 64-bit FNV-1a hash of /etc/machine-id, or of the host name where there is none. */
const uint16_t *tms_GetDeviceID(void)
{
    char source[256] = "";
    char text[32];
    uint64_t hash = 1469598103934665603ULL;
    FILE *file = fopen("/etc/machine-id", "r");
    if (!file || !fgets(source, sizeof source, file))
        gethostname(source, sizeof source - 1);
    if (file)
        fclose(file);
    for (const char *c = source; *c; c++)
        hash = (hash ^ (unsigned char)*c) * 1099511628211ULL;
    snprintf(text, sizeof text, "%04X-%04X-%04X-%04X", (unsigned)(hash >> 48), (unsigned)(hash >> 32) & 0xFFFF,
             (unsigned)(hash >> 16) & 0xFFFF, (unsigned)hash & 0xFFFF);
    return utf16(device_id, sizeof device_id / sizeof *device_id, text);
}
