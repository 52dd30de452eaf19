#!/usr/bin/env bash
# Stand-in for the relay board: reads the board's end of the serial cable (the path given) and
# prints, for each byte that arrives, what the relay does: 0x99 switches it on, 0x11 off.
stdbuf -o0 od -An -v -tx1 -w1 < "$1" | while read -r byte; do
  case $byte in
    99) echo "relay on" ;;
    11) echo "relay off" ;;
    *) echo "ignored 0x$byte" ;;
  esac
done
