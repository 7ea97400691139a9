/* Stand-in for the Windows DLLs iphlpapi.dll (SendARP) and netapi32.dll (NetWkstaGetInfo,
 * NetApiBufferFree), as 002_Devicetester declares them. Mono maps both DLL names to this library
 * through <dllmap> in the program's App.config. SendARP reads the kernel's ARP table instead of
 * sending a request; NetWkstaGetInfo asks the host for its NetBIOS node status (UDP 137). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <netdb.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <netinet/in.h>
#include <arpa/inet.h>

#define NO_ERROR 0
#define ERROR_BAD_NETPATH 53
#define ERROR_BAD_NET_NAME 67
#define ERROR_INVALID_LEVEL 124
#define ERROR_BUFFER_OVERFLOW 111

/* DestIP is the IPv4 address as it lies in memory (network byte order). */
int SendARP(uint32_t DestIP, uint32_t SrcIP, unsigned char *pMacAddr, int *PhyAddrLen)
{
    char line[256], ip[64], hw[64];
    unsigned int flags, m[6];
    int found = ERROR_BAD_NET_NAME;
    struct in_addr want = { DestIP };
    FILE *f;
    (void)SrcIP;
    if (*PhyAddrLen < 6)
        return ERROR_BUFFER_OVERFLOW;
    f = fopen("/proc/net/arp", "r");
    if (f == NULL)
        return ERROR_BAD_NET_NAME;
    while (found != NO_ERROR && fgets(line, sizeof line, f)) {
        /* IP address, HW type, Flags, HW address, Mask, Device; flags 0 is an incomplete entry */
        if (sscanf(line, "%63s %*s %x %63s", ip, &flags, hw) == 3 && flags != 0
            && strcmp(ip, inet_ntoa(want)) == 0
            && sscanf(hw, "%x:%x:%x:%x:%x:%x", &m[0], &m[1], &m[2], &m[3], &m[4], &m[5]) == 6) {
            for (int i = 0; i < 6; i++)
                pMacAddr[i] = (unsigned char)m[i];
            *PhyAddrLen = 6;
            found = NO_ERROR;
        }
    }
    fclose(f);
    return found;
}

/* Layout of WKSTA_INFO_100 as the caller's Structure declares it. */
typedef struct {
    int32_t id;
    uint16_t *computername;
    uint16_t *langroup;
    int32_t ver_major;
    int32_t ver_minor;
} WKSTA_INFO_100;

/* Sends a node status request (NBSTAT, RFC 1002 4.2.17) for "*" and returns the answer's length. */
static int node_status(const char *host, unsigned char *ans, int size)
{
    unsigned char q[50] = { 0x4e, 0x42, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 32, 'C', 'K' };
    struct addrinfo hints = { 0 }, *ai;
    struct timeval tv = { 1, 0 };
    int s, n = -1;
    for (int i = 15; i < 45; i++)
        q[i] = 'A';
    q[45] = 0; q[46] = 0; q[47] = 0x21; q[48] = 0; q[49] = 1;
    hints.ai_family = AF_INET;
    hints.ai_socktype = SOCK_DGRAM;
    if (getaddrinfo(host, "137", &hints, &ai) != 0)
        return -1;
    s = socket(AF_INET, SOCK_DGRAM, 0);
    if (s >= 0) {
        setsockopt(s, SOL_SOCKET, SO_RCVTIMEO, &tv, sizeof tv);
        for (int tries = 0; tries < 2 && n < 0; tries++)
            if (sendto(s, q, sizeof q, 0, ai->ai_addr, ai->ai_addrlen) == sizeof q)
                n = recv(s, ans, size, 0);
        close(s);
    }
    freeaddrinfo(ai);
    return n;
}

/* Copies a space-padded 15-character NetBIOS name to UTF-16 without the padding. */
static uint16_t *put_name(uint16_t *dst, const unsigned char *name)
{
    int len = 15;
    while (len > 0 && (name[len - 1] == ' ' || name[len - 1] == 0))
        len--;
    for (int i = 0; i < len; i++)
        dst[i] = name[i];
    dst[len] = 0;
    return dst + len + 1;
}

/* servername: VB's Declare passes a ByVal String as VBByRefStr, which Mono hands over as a UTF-8
 * char buffer whatever the Declare's charset (seen: not UTF-16 as on Windows). */
int NetWkstaGetInfo(const char *servername, int level, void **bufptr)
{
    char host[256];
    unsigned char ans[1024];
    const unsigned char *computer = NULL, *group = NULL, *p;
    int i = 0, n, count;
    WKSTA_INFO_100 *info;
    *bufptr = NULL;
    if (level != 100)
        return ERROR_INVALID_LEVEL;
    if (servername != NULL) {
        while (servername[0] == '\\')
            servername++;
        for (; servername[i] != 0 && i < 255; i++)
            host[i] = servername[i];
    }
    host[i] = 0;
    if (i == 0)
        strcpy(host, "127.0.0.1");
    n = node_status(host, ans, sizeof ans);
    /* header (12), answer name (34, or a 2-byte pointer), type, class, TTL, RDLENGTH, NUM_NAMES */
    if (n < 14 || ans[0] != 0x4e || ans[1] != 0x42 || (ans[2] & 0x80) == 0)
        return ERROR_BAD_NETPATH;
    p = ans + 12 + ((ans[12] & 0xc0) == 0xc0 ? 2 : 34);
    if (p + 11 > ans + n || p[1] != 0x21)
        return ERROR_BAD_NETPATH;
    count = p[10];
    p += 11;
    /* Each entry: 15-character name, suffix, 2 flag bytes; the group bit is 0x80 of the first */
    for (; count > 0 && p + 18 <= ans + n; count--, p += 18) {
        if (p[15] != 0x00)
            continue;
        if ((p[16] & 0x80) == 0 && computer == NULL)
            computer = p;
        else if ((p[16] & 0x80) != 0 && group == NULL)
            group = p;
    }
    if (computer == NULL)
        return ERROR_BAD_NETPATH;
    info = calloc(1, sizeof *info + 2 * 16 * sizeof(uint16_t));
    if (info == NULL)
        return 8; /* ERROR_NOT_ENOUGH_MEMORY */
    info->id = 500; /* PLATFORM_ID_NT */
    info->computername = (uint16_t *)(info + 1);
    info->langroup = put_name(info->computername, computer);
    if (group != NULL)
        put_name(info->langroup, group);
    *bufptr = info;
    return NO_ERROR;
}

int NetApiBufferFree(void *bufptr)
{
    free(bufptr);
    return NO_ERROR;
}
