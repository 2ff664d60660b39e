#!/usr/bin/env bash
# Sourced: gives the shell a display (Xvfb with openbox beside it) when it has none.
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:77
  if ! pgrep -f "Xvfb :77" >/dev/null; then
    rm -f /tmp/.X11-unix/X77 /tmp/.X77-lock
    Xvfb :77 -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 &
    for i in $(seq 1 50); do [ -e /tmp/.X11-unix/X77 ] && break; sleep 0.1; done
    openbox >/dev/null 2>&1 &
    sleep 1
  fi
fi
export MONO_IOMAP=all
