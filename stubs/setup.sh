#!/usr/bin/env bash
# Makes this machine's root "/" the stand-in for drive C: (run as root, once): builds the WinRAR stand-in
# into "/Program Files/WinRAR/bin" with a script "/Program Files/WinRAR/WinRAR.exe" that runs it, and links
# "/C:\" to "/" and "/C:\Program Files\WinRAR\WinRAR.exe" to that script, so that the updater, started from
# "/", finds both through the paths it names.
set -e
dotnet build "$(dirname "$0")/WinRAR/WinRAR.vbproj" -o "/Program Files/WinRAR/bin"
printf '#!/bin/sh\nexec mono "/Program Files/WinRAR/bin/WinRAR.exe" "$@"\n' > "/Program Files/WinRAR/WinRAR.exe"
chmod +x "/Program Files/WinRAR/WinRAR.exe"
ln -sfn / '/C:\'
ln -sfn "/Program Files/WinRAR/WinRAR.exe" '/C:\Program Files\WinRAR\WinRAR.exe'
