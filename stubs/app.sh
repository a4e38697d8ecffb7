#!/bin/sh
# Stand-in for the application that the updater updates and restarts: it only records the arguments it was started with.
echo "$*" >> "$(dirname "$0")/started.txt"
