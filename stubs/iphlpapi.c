/*
 * Stand-in for Windows' iphlpapi.dll on Linux, with SendARP alone, as Module1 declares it.
 * It does the real work through the kernel: one UDP datagram to DestIP makes the kernel resolve
 * the address by ARP, then the kernel's neighbour table (/proc/net/arp) is read until that
 * address's entry is complete or about 3 seconds have passed. SrcIP is ignored: the system
 * picks the interface. Built by src/ArpScan.vbproj as libiphlpapi.dll.so beside the program.
 */
#include <arpa/inet.h>
#include <net/if_arp.h>
#include <netinet/in.h>
#include <stdint.h>
#include <stdio.h>
#include <sys/socket.h>
#include <unistd.h>

/* Copies the MAC of a complete entry for DestIP (network byte order) into Mac; 1 when found. */
static int ReadNeighbour(uint32_t DestIP, unsigned char *Mac)
{
    char Line[256], Ip[64];
    unsigned int Type, Flags, M[6];
    struct in_addr Address;
    int Found = 0;
    FILE *Table = fopen("/proc/net/arp", "r");

    if (Table == NULL)
        return 0;
    while (!Found && fgets(Line, sizeof Line, Table) != NULL) {
        if (sscanf(Line, "%63s 0x%x 0x%x %x:%x:%x:%x:%x:%x", Ip, &Type, &Flags,
                   &M[0], &M[1], &M[2], &M[3], &M[4], &M[5]) == 9
            && (Flags & ATF_COM) && inet_pton(AF_INET, Ip, &Address) == 1
            && Address.s_addr == DestIP) {
            for (int i = 0; i < 6; i++)
                Mac[i] = (unsigned char)M[i];
            Found = 1;
        }
    }
    fclose(Table);
    return Found;
}

/* DestIP as an in_addr's s_addr; PhyAddrLen carries the buffer size in and the MAC length out. */
int SendARP(uint32_t DestIP, uint32_t SrcIP, unsigned char *pMacAddr, int *PhyAddrLen)
{
    struct sockaddr_in To = {0};
    int Socket = socket(AF_INET, SOCK_DGRAM, 0);

    (void)SrcIP;
    To.sin_family = AF_INET;
    To.sin_port = htons(9);
    To.sin_addr.s_addr = DestIP;
    if (Socket >= 0) {
        sendto(Socket, "", 0, 0, (struct sockaddr *)&To, sizeof To);
        close(Socket);
    }
    if (*PhyAddrLen >= 6) {
        for (int Tries = 0; Tries < 300; Tries++) {
            if (ReadNeighbour(DestIP, pMacAddr)) {
                *PhyAddrLen = 6;
                return 0;
            }
            usleep(10000);
        }
    }
    *PhyAddrLen = 0;
    return 1;
}
