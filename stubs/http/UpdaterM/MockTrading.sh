#!/bin/sh
# Stand-in for the MockTrading program: writes the command line it was started with beside itself.
echo "$0 $*" > "$(dirname "$0")/MockTrading.cmdline"
