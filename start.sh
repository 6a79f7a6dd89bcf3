#!/usr/bin/env bash
# Starts the program in run/ with its stand-ins from stubs/: the SQL Server stand-in named by
# Config.xml, one device stand-in per Machine.xml row printing its mode's sample printout, and
# the WHT folder holding a sample CSV file. Closing the program ends what this started.
set -e
cd "$(dirname "$0")"
dotnet build src/AldaRio.vbproj -v q -nologo
dotnet build stubs/StandIns.vbproj -v q -nologo
stand_ins="dotnet $PWD/stubs/bin/Debug/net10.0/StandIns.dll"
rm -rf run
mkdir -p run/wht/Processed run/wht/Error
cp src/bin/Debug/net48/Machine.xml src/bin/Debug/net48/Config.xml run/
cp stubs/samples/B001.csv run/wht/
port=$(sed -n 's/.*<Servername>.*,\([0-9]*\)<.*/\1/p' run/Config.xml)
$stand_ins sql "$port" src/CalralorWeigher.sql & pids=$!
trap 'kill $pids 2>/dev/null' EXIT
while read -r mode device_port; do
  if [ -f "stubs/samples/$mode.txt" ]; then
    $stand_ins device "$device_port" "stubs/samples/$mode.txt" & pids="$pids $!"
  fi
done < <(paste <(sed -n 's/.*<Mode>\(.*\)<\/Mode>.*/\1/p' run/Machine.xml) <(sed -n 's/.*<Port>\(.*\)<\/Port>.*/\1/p' run/Machine.xml))
until (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
cd run
MONO_IOMAP=all mono ../src/bin/Debug/net48/AldaRio.exe
