#!/bin/sh
# Test data: stands in for the Windows script OFAStart.cmd and notes that it ran.
echo OFAStart >> "$(dirname "$0")/scripts.log"
