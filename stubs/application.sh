#!/bin/sh
# Stand-in for the application that the updater keeps current and starts (it is outside this
# project): it prints the arguments it was started with, one a line.
echo "application stand-in started with $# argument(s):"
for sArg in "$@"; do
    echo "  $sArg"
done
