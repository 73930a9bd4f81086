/* Stands in for the product's native DNSDiscoveryLib.dll (called by 005 EduPro's DnsTxtRecordLookup): finds the
   server's address in a DNS TXT record. It asks, over UDP, the resolver DNSDISCOVERY_RESOLVER ("ip" or "ip:port";
   else the first nameserver of /etc/resolv.conf) for the TXT record named by DNSDISCOVERY_RECORD, and hands back
   the record's first string. Return codes are DnsTxtRecordLookup.GetDnsTxtRecordHostReturnCode. */
#include <arpa/inet.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <unistd.h>

enum { Success, InvalidParams, BufferTooSmall, HostNotFound, Timeout };

static char failure[512];

static int fail(int code, const char *what)
{
    snprintf(failure, sizeof failure, "%s", what);
    return code;
}

static int resolver(struct sockaddr_in *to)
{
    char line[256], ip[64] = "";
    int port = 53;
    const char *setting = getenv("DNSDISCOVERY_RESOLVER");
    if (setting && *setting) {
        if (sscanf(setting, "%63[^:]:%d", ip, &port) < 1) return 0;
    } else {
        FILE *conf = fopen("/etc/resolv.conf", "r");
        while (conf && !*ip && fgets(line, sizeof line, conf)) sscanf(line, "nameserver %63s", ip);
        if (conf) fclose(conf);
    }
    memset(to, 0, sizeof *to);
    to->sin_family = AF_INET;
    to->sin_port = htons((uint16_t)port);
    return inet_pton(AF_INET, ip, &to->sin_addr) == 1;
}

/* skips a (possibly compressed) name; -1 when it runs off the message */
static int skip_name(const unsigned char *m, int len, int at)
{
    while (at < len) {
        if ((m[at] & 0xC0) == 0xC0) return at + 2;
        if (m[at] == 0) return at + 1;
        at += m[at] + 1;
    }
    return -1;
}

static int lookup(char *text, int size)
{
    const char *name = getenv("DNSDISCOVERY_RECORD");
    struct sockaddr_in to;
    unsigned char q[512], r[4096];
    int n = 12, id = getpid() & 0xFFFF;
    if (!name || !*name || strlen(name) > 250) return fail(InvalidParams, "DNSDISCOVERY_RECORD names no TXT record");
    if (!resolver(&to)) return fail(InvalidParams, "no resolver (DNSDISCOVERY_RESOLVER or /etc/resolv.conf)");

    memset(q, 0, 12);
    q[0] = id >> 8; q[1] = id & 0xFF; q[2] = 0x01; q[5] = 1;               /* recursion desired, one question */
    for (const char *label = name; *label;) {
        const char *dot = strchr(label, '.');
        int l = dot ? (int)(dot - label) : (int)strlen(label);
        if (l == 0 || l > 63) return fail(InvalidParams, "bad record name");
        q[n++] = (unsigned char)l; memcpy(q + n, label, l); n += l;
        label += l + (dot ? 1 : 0);
    }
    q[n++] = 0; q[n++] = 0; q[n++] = 16; q[n++] = 0; q[n++] = 1;             /* TXT, IN */

    int s = socket(AF_INET, SOCK_DGRAM, 0);
    struct timeval wait = { 3, 0 };
    setsockopt(s, SOL_SOCKET, SO_RCVTIMEO, &wait, sizeof wait);
    int len = -1;
    if (sendto(s, q, n, 0, (struct sockaddr *)&to, sizeof to) == n)
        while (((len = recv(s, r, sizeof r, 0)) < 0 && errno == EINTR) || (len >= 12 && ((r[0] << 8) | r[1]) != id)) { }   /* the runtime's signals interrupt the wait */
    close(s);
    if (len < 12) return fail(Timeout, "no answer from the resolver");
    if ((r[3] & 0x0F) != 0) return fail(HostNotFound, (r[3] & 0x0F) == 3 ? "no such name" : "the resolver refused the query");

    int at = 12;
    for (int i = (r[4] << 8) | r[5]; i > 0 && at > 0; i--)
        if ((at = skip_name(r, len, at)) > 0) at += 4;
    for (int i = (r[6] << 8) | r[7]; i > 0 && at > 0; i--) {
        at = skip_name(r, len, at);
        if (at < 0 || at + 10 > len) break;
        int type = (r[at] << 8) | r[at + 1], rdlength = (r[at + 8] << 8) | r[at + 9];
        at += 10;
        if (at + rdlength > len) break;
        if (type == 16 && rdlength > 0 && r[at] < rdlength) {
            if (r[at] >= size) return fail(BufferTooSmall, "the record does not fit the buffer");
            memcpy(text, r + at + 1, r[at]);
            text[r[at]] = 0;
            return Success;
        }
        at += rdlength;
    }
    return fail(HostNotFound, "the answer holds no TXT record");
}

static void put(uint16_t *out, uint32_t size, const char *text)
{
    uint32_t i = 0;
    for (; out && size && text[i] && i + 1 < size; i++) out[i] = (unsigned char)text[i];
    if (out && size) out[i] = 0;
}

uint32_t GetDNSTxtRecordHost(uint16_t *hostOut, uint32_t strLen)
{
    char text[256];
    if (!hostOut || strLen == 0) return fail(InvalidParams, "no buffer");
    int code = lookup(text, strLen < sizeof text ? (int)strLen : (int)sizeof text);
    if (code == Success) put(hostOut, strLen, text);
    return code;
}

uint32_t GetFailureInfo(uint16_t *infoOut, uint32_t strLen)
{
    put(infoOut, strLen, failure);
    return Success;
}
