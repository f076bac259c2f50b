#!/bin/bash
# Flashes FIRMWARE through the example to the device stand-in, over a socat pseudo-terminal pair.
# Usage: stubs/run-example.sh FIRMWARE DESTINATION. The device's image lands in stubs/image.bin.
set -e
cd "$(dirname "$0")/.."
firmware=$(realpath "$1")
gcc -shared -fPIC -o stubs/ptyline.so stubs/ptyline.c -ldl
dotnet build -v q -nologo example
dotnet build -v q -nologo stubs/BootloaderDevice
export LD_PRELOAD=$PWD/stubs/ptyline.so
line=$(mktemp -d)
socat -d -d pty,raw,echo=0,link=$line/device pty,raw,echo=0,link=$line/host 2> $line/log &
socat=$!
trap 'kill $socat $device 2>/dev/null; rm -rf $line' EXIT
until grep -q "starting data transfer loop" $line/log; do sleep 0.1; done
rm -f stubs/image.bin
mono stubs/BootloaderDevice/bin/Debug/net48/BootloaderDevice.exe $line/device stubs/image.bin 7 3 &
device=$!
xvfb-run -a mono example/bin/Debug/net48/Example.exe $line/host "$firmware" "$2"
