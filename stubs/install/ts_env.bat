@echo off
rem Environment of the stand-in install
set TSC_TEMP_DIR=%TEMP%
