@echo on
wmic product call install true, "", "\daltaRa\Current\Setup.msi"
@echo off
ECHO INSTALL COMPLETE
PING localhost -n 2 > NUL
exit
