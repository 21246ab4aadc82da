#!/usr/bin/env bash
# Builds the program and the stand-ins, starts the card-site stand-in on 127.0.0.1 with the sample
# statement, points LoginURLTS3 at it and runs the program. The site stops when the window closes.
set -euo pipefail
cd "$(dirname "$0")"
for project in src stubs/MonoWebKit stubs/CardSite; do
    dotnet build "$project" -nologo -v q
done
prefix="http://127.0.0.1:${PORT:-8080}/"
mono stubs/CardSite/bin/Debug/net48/CardSite.exe "$prefix" user1 pass1 stubs/CardSite/statement.csv 5 &
trap "kill $!" EXIT
csharp -e "Microsoft.Win32.Registry.SetValue(@\"HKEY_CURRENT_USER\\Software\\Downloader\", \"LoginURLTS3\", \"${prefix}login\");"
MONO_IOMAP=all MONO_BROWSER_ENGINE=webkit MONO_PATH=stubs/MonoWebKit/bin/Debug/net48 \
    mono src/bin/Debug/net48/InvoiceDownloader.exe
