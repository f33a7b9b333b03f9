#!/usr/bin/env bash
# Device stand-in, not a real device: echoes back every byte it receives, through Debian's socat.
#   stubs/echo-device.sh tcp PORT      a device on 127.0.0.1:PORT
#   stubs/echo-device.sh serial PATH   a device on a pseudo-terminal (serial port) linked at PATH
case "$1" in
  tcp) exec socat TCP-LISTEN:"$2",bind=127.0.0.1,reuseaddr,fork PIPE ;;
  serial) exec socat pty,raw,echo=0,link="$2" PIPE ;;
  *) echo "usage: $0 tcp PORT | serial PATH" >&2; exit 2 ;;
esac
