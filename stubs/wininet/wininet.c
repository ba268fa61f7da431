/* Stand-in for the Windows wininet.dll, built for Mono on Linux: it is not the Windows library.
 * Only InternetGetConnectedState is given. It reports the LAN flag (2) and TRUE when a network
 * interface other than loopback is up, else flags 0 and FALSE. */
#include <ifaddrs.h>
#include <net/if.h>
#include <stddef.h>

int InternetGetConnectedState(int *flags, int reserved)
{
    struct ifaddrs *list, *item;
    int up = 0;
    (void)reserved;
    if (getifaddrs(&list) == 0) {
        for (item = list; item != NULL; item = item->ifa_next)
            if ((item->ifa_flags & IFF_UP) && !(item->ifa_flags & IFF_LOOPBACK))
                up = 1;
        freeifaddrs(list);
    }
    if (flags != NULL)
        *flags = up ? 2 : 0;
    return up;
}
