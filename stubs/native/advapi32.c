/* Stand-in for the Windows advapi32.dll under Mono: CredMarshalCredential, which the smart-card logon
 * calls to turn the card certificate into a user name. Only the certificate credential type (1) is
 * served: its CERT_CREDENTIAL_INFO {DWORD cbSize; BYTE rgbHashOfCert[20]} becomes the string
 * "CERT:" followed by the SHA-1 hash in 40 upper-case hex digits (an encoding of this stand-in's own),
 * handed back as a UTF-16 string (16-bit units, as CharSet.Unicode reads it) in memory from malloc.
 * Any other type fails (returns 0). */
#include <stdint.h>
#include <stdlib.h>

#define CERT_CREDENTIAL 1
#define HASH_SIZE 20

typedef struct {
    uint32_t cbSize;
    unsigned char rgbHashOfCert[HASH_SIZE];
} CERT_CREDENTIAL_INFO;

int CredMarshalCredential(int credType, void *credential, uint16_t **marshaledCredential)
{
    static const char marker[] = "CERT:", hex[] = "0123456789ABCDEF";
    const CERT_CREDENTIAL_INFO *info = credential;
    uint16_t *s, *p;
    int i;
    if (credType != CERT_CREDENTIAL || info == NULL || marshaledCredential == NULL)
        return 0;
    s = p = malloc((sizeof marker - 1 + 2 * HASH_SIZE + 1) * sizeof *s);
    if (s == NULL)
        return 0;
    for (i = 0; marker[i]; i++) *p++ = (uint16_t)marker[i];
    for (i = 0; i < HASH_SIZE; i++) {
        *p++ = (uint16_t)hex[info->rgbHashOfCert[i] >> 4];
        *p++ = (uint16_t)hex[info->rgbHashOfCert[i] & 15];
    }
    *p = 0;
    *marshaledCredential = s;
    return 1;
}
