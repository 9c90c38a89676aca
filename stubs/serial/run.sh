#!/usr/bin/env bash
# Stand-in for the serial device and the cable to the NC machine. socat makes a pseudo-terminal
# pair: the PC's end is linked at /dev/ttyUSB0 (Mono lists it as a port), the machine's end at
# /tmp/nc-machine, where a test or a person plays the machine. ioctl.c, built here and put into
# LD_PRELOAD, lets Mono set the modem lines that a pty lacks. Then the given command runs, with
# MONO_IOMAP=all so that the program's paths with backslashes work.
# Usage: stubs/serial/run.sh COMMAND [ARG...]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=/dev/ttyUSB0
machine=/tmp/nc-machine
gcc -shared -fPIC -o "$here/ioctl.so" "$here/ioctl.c" -ldl
socat pty,raw,echo=0,link=$port pty,raw,echo=0,link=$machine &
trap 'kill $!' EXIT
for _ in $(seq 50); do [ -e $port ] && [ -e $machine ] && break; sleep 0.1; done
# Both ends stay open here, so socat goes on when the program closes its port.
exec 3<>$port 4<>$machine
LD_PRELOAD="$here/ioctl.so" MONO_IOMAP=all "$@"
