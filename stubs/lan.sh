#!/bin/bash
# Stand-in LAN for ArpScan, made with iproute2 (run as root): the scanner namespace "arpscan" holds
# a bridge with the scanner's address 10.99.0.1/24, and two host namespaces joined to it by veth
# pairs, each with its own address, MAC (two vendors of oui.txt) and name for the reverse lookup.
# Running it again remakes what is there; it stops with an error where it cannot.
set -euo pipefail

for ns in arpscan arpscan-h2 arpscan-h3; do
    ip netns del "$ns" 2>/dev/null || true
done

ip netns add arpscan
ip -n arpscan link set lo up
ip -n arpscan link add br0 type bridge
ip -n arpscan addr add 10.99.0.1/24 dev br0
ip -n arpscan link set br0 up

host() { # last octet, MAC
    ip netns add "arpscan-h$1"
    ip -n arpscan link add "veth$1" type veth peer name eth0 netns "arpscan-h$1"
    ip -n arpscan link set "veth$1" master br0 up
    ip -n "arpscan-h$1" link set eth0 address "$2" up
    ip -n "arpscan-h$1" addr add "10.99.0.$1/24" dev eth0
}
host 2 dc:a6:32:00:00:02
host 3 08:00:27:00:00:03

mkdir -p /etc/netns/arpscan
printf '127.0.0.1 localhost\n10.99.0.2 pi.arpscan.test\n10.99.0.3 desk.arpscan.test\n' > /etc/netns/arpscan/hosts
