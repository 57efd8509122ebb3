#!/bin/bash
# make-test-disk.sh OUT.img: builds the 64 MB test disk image used by the C# and VB tests (no mounting).
# MBR (disk identifier 0x1234abcd), 512-byte sectors:
#   1: start  2048, 40960 sectors (20 MB), type 6,   FAT16
#   2: start 43008, 16384 sectors  (8 MB), type 7,   NTFS
#   3: start 59392, to the end,            type 5,   extended, holding
#   5: start 61440, 69632 sectors (34 MB), type 0x0C, FAT32 (1 sector per cluster, enough clusters for FAT32)
# The volumes are empty; callers add files with mtools / ntfscp (offset = start sector x 512).
set -e
[ $# -eq 1 ] || { echo "usage: $0 OUT.img" >&2; exit 2; }
out=$1
tmp=$(mktemp -d)
trap 'rm -rf "$tmp"' EXIT

rm -f "$out"
truncate -s 64M "$out"
sfdisk -q --no-reread --no-tell-kernel "$out" >/dev/null <<'TABLE'
label: dos
label-id: 0x1234abcd
unit: sectors

start=2048, size=40960, type=6
start=43008, size=16384, type=7
start=59392, type=5
start=61440, type=c
TABLE

# put FILE START: writes a formatted partition file into the image at START sectors.
put() { dd if="$1" of="$out" bs=1M seek=$(($2 * 512)) oflag=seek_bytes conv=notrunc status=none; }

truncate -s $((40960 * 512)) "$tmp/p1"
mkfs.fat -F 16 -h 2048 -g 255/63 --invariant -i 1234a001 -n DP5FAT16 "$tmp/p1" >/dev/null 2>&1
put "$tmp/p1" 2048

truncate -s $((16384 * 512)) "$tmp/p2"
mkntfs -F -Q -T -q -L DP5NTFS -p 43008 -H 255 -S 63 "$tmp/p2" >/dev/null 2>&1
put "$tmp/p2" 43008

truncate -s $((69632 * 512)) "$tmp/p5"
mkfs.fat -F 32 -S 512 -s 1 -h 61440 -g 255/63 --invariant -i 1234a005 -n DP5FAT32 "$tmp/p5" >/dev/null 2>&1
put "$tmp/p5" 61440
