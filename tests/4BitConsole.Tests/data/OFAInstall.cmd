#!/bin/sh
# Test data: stands in for the Windows script OFAInstall.cmd and notes that it ran.
echo OFAInstall >> "$(dirname "$0")/scripts.log"
