#!/bin/sh
# Test data: stands in for the Windows script OFAStop.cmd and notes that it ran.
echo OFAStop >> "$(dirname "$0")/scripts.log"
