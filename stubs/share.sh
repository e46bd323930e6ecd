#!/bin/bash
# Lays out an update share as a deployer would: <share>/AutoUpdater.exe (the stand-in in
# stubs/AutoUpdater), <share>/Example/ holding an Example build of the given version (2.0.0.0
# unless given) with the library, and <share>/Example/AutoUpdater.dat naming those files.
set -e
share=$1
here=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$here/stubs/AutoUpdater" -c Release -v q -nologo -o "$share"
dotnet build "$here/example" -c Release -v q -nologo -p:Version=${2:-2.0.0.0} -o "$share/Example"
printf 'Example.exe?\nSoldalinDeploymentAutoUpdater.dll?\n' > "$share/Example/AutoUpdater.dat"
