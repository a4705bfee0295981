#!/usr/bin/env bash
# Starts the program on the stand-ins (README, "Start the program"): builds the solution when it is not built,
# makes run/RFIDWarehouse.sqlite from the schema script and samples/readers.sql when it is missing, starts the
# three stand-ins and waits until each listens, then starts the program; when it exits, ends the stand-ins.
set -u
cd "$(dirname "$0")"
bin=bin/Debug/net48
for exe in 001_WarehouseInventory/src/$bin/WarehouseInventory.exe stubs/{SqlServer,LlrpReader,SshConsole}/$bin/*.exe; do
    [ -f "$exe" ] || { dotnet build WarehouseInventory.sln -nologo -v q || exit 1; break; }
done
mkdir -p run
if [ ! -f run/RFIDWarehouse.sqlite ]; then
    { sed -e '/^IF OBJECT_ID/d' -e 's/^CREATE TABLE/CREATE TABLE IF NOT EXISTS/' -e 's/(max)//' \
        001_WarehouseInventory/src/Warehouse_Inventory/DB/Schema.sql; cat samples/readers.sql; } |
        sqlite3 run/RFIDWarehouse.sqlite || { rm -f run/RFIDWarehouse.sqlite; exit 1; }
fi

pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap 'exit 130' INT TERM
# start NAME ARGS...: starts stubs/NAME with its output in run/NAME.log, and waits until it listens
start() {
    local name=$1; shift
    mono "stubs/$name/$bin/$name.exe" "$@" >"run/$name.log" 2>&1 &
    pids+=($!)
    for _ in $(seq 300); do
        grep -q listening "run/$name.log" && return 0
        kill -0 $! 2>/dev/null || break
        sleep 0.1
    done
    echo "$name did not start; see run/$name.log" >&2
    exit 1
}
start SqlServer run/RFIDWarehouse.sqlite
start LlrpReader --serial 370-17-01-0001 --hubs 2,1,2/3,0 --tag 3120444F434B2D3037202020202020202020202020202020202020202020:1:-58::79C2
start SshConsole 22 "<username>" "<password>" run/ssh.log

export MONO_IOMAP=all
program=(mono 001_WarehouseInventory/src/$bin/WarehouseInventory.exe)
if [ -n "${DISPLAY:-}" ]; then "${program[@]}"; else xvfb-run -a "${program[@]}"; fi
