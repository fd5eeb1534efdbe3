/*
 * Stand-in for Windows' IP Helper DLL (IpHlpApi.dll, not to be had here): the one call that
 * modLicense.GetIpAddresses makes, GetIpAddrTable, answered from this machine's own IPv4
 * addresses. The table has the MIB_IPADDRTABLE layout: a 32-bit entry count, then one 24-byte
 * row per address that starts with the address in network byte order.
 */
#include <arpa/inet.h>
#include <ifaddrs.h>
#include <net/if.h>
#include <netinet/in.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define NO_ERROR 0
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122

typedef struct {
    uint32_t dwAddr;
    uint32_t dwIndex;
    uint32_t dwMask;
    uint32_t dwBCastAddr;
    uint32_t dwReasmSize;
    uint16_t unused1;
    uint16_t wType;
} MIB_IPADDRROW;

static int by_address(const void *a, const void *b)
{
    uint32_t x = ntohl(((const MIB_IPADDRROW *)a)->dwAddr);
    uint32_t y = ntohl(((const MIB_IPADDRROW *)b)->dwAddr);
    return (x > y) - (x < y);
}

uint32_t GetIpAddrTable(unsigned char *pIpAddrTable, uint32_t *pdwSize, int bOrder)
{
    struct ifaddrs *list, *ifa;
    uint32_t count = 0, needed, i = 0;
    MIB_IPADDRROW *rows;

    if (pdwSize == NULL)
        return ERROR_INVALID_PARAMETER;
    if (getifaddrs(&list) != 0)
        return ERROR_INVALID_PARAMETER;
    for (ifa = list; ifa != NULL; ifa = ifa->ifa_next)
        if (ifa->ifa_addr != NULL && ifa->ifa_addr->sa_family == AF_INET)
            count++;

    needed = 4 + count * sizeof(MIB_IPADDRROW);
    if (pIpAddrTable == NULL || *pdwSize < needed) {
        *pdwSize = needed;
        freeifaddrs(list);
        return ERROR_INSUFFICIENT_BUFFER;
    }

    memset(pIpAddrTable, 0, needed);
    memcpy(pIpAddrTable, &count, 4);
    rows = (MIB_IPADDRROW *)(pIpAddrTable + 4);
    for (ifa = list; ifa != NULL; ifa = ifa->ifa_next) {
        if (ifa->ifa_addr == NULL || ifa->ifa_addr->sa_family != AF_INET)
            continue;
        rows[i].dwAddr = ((struct sockaddr_in *)ifa->ifa_addr)->sin_addr.s_addr;
        rows[i].dwIndex = if_nametoindex(ifa->ifa_name);
        if (ifa->ifa_netmask != NULL)
            rows[i].dwMask = ((struct sockaddr_in *)ifa->ifa_netmask)->sin_addr.s_addr;
        i++;
    }
    freeifaddrs(list);

    if (bOrder)
        qsort(rows, count, sizeof(MIB_IPADDRROW), by_address);
    *pdwSize = needed;
    return NO_ERROR;
}
