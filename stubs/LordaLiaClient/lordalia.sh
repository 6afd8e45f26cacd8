#!/bin/sh
# Starts the LordaLia client stand-in under a copy of the Mono runtime named "lordalia", so that Mono
# finds its process by that name. With --wait it stays in the foreground; without, it runs on its
# own, as a program started from a menu does (a Mono process does not see its own children by name).
d=$(dirname "$0")
if [ "$1" = "--wait" ]; then exec "$d/lordalia" "$d/lordalia.exe"; fi
"$d/lordalia" "$d/lordalia.exe" &
