#!/bin/sh
# Test data: stands in for the Windows script OFAUninstall.cmd and notes that it ran.
echo OFAUninstall >> "$(dirname "$0")/scripts.log"
