#!/bin/sh
# Lays out, in the working folder given (default: the current one), what Setup.vb finds at its own
# paths: the app-data folder C:\NinjaAutoprovAppData\ with the stand-ins for verpatch.exe,
# signtool.exe and MsiWrapperBatch.exe (stubs/Tools), and the web application's App_Data\ with the
# default icon NinjaEnt.ico. Under Mono those paths are relative and keep their backslashes: file
# calls look for a folder named "C:\NinjaAutoprovAppData\", and Process.Start for
# "C:/NinjaAutoprovAppData/", and a program started with an unquoted argument such as signtool's
# "/f C:\NinjaAutoprovAppData\/x.pfx" gets "C:NinjaAutoprovAppData/x.pfx", so all three are made, the
# last two links to the first.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=${1:-.}
dotnet build "$here/Tools/Tools.vbproj" -nologo -v q -o "$here/Tools/out" >/dev/null
mkdir -p "$dir/C:\\NinjaAutoprovAppData\\" "$dir/C:" "$dir/App_Data\\"
for tool in verpatch signtool MsiWrapperBatch; do
    cp "$here/Tools/out/Tools.exe" "$dir/C:\\NinjaAutoprovAppData\\/$tool.exe"
    chmod +x "$dir/C:\\NinjaAutoprovAppData\\/$tool.exe"
done
ln -sfn "../C:\\NinjaAutoprovAppData\\" "$dir/C:/NinjaAutoprovAppData"
ln -sfn "C:\\NinjaAutoprovAppData\\" "$dir/C:NinjaAutoprovAppData"
cp "$here/../example/App_Data/NinjaEnt.ico" "$dir/App_Data\\/"
