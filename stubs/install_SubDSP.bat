#!/bin/sh
# Stand-in for the sub-display driver package's install script: only records that it ran.
echo "install_SubDSP.bat ran" >> driver.log
