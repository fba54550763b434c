#!/usr/bin/env bash
# Starts ValnoNex against the stand-ins, all on loopback: the instrument (stubs/VP2StandIn) with
# its Tibbo module on 127.0.0.1:65535 and its USB side, and the FTDI stand-in's two interfaces
# (MR500001 and a blank FTA1B2C3) leading to it. ValnoNex runs from .run/ with its Tibbo address
# set to 127.0.0.1; the stand-ins stop when it closes. Arguments go to the instrument stand-in
# (--bootloader: switched on with R and UP held, for the VIO card update).
set -euo pipefail
cd "$(dirname "$0")/.."
top=$PWD
out=src/bin/Debug/net48
sim=stubs/VP2StandIn/bin/Debug/net48/VP2StandIn.exe
[ -f "$out/ValnoNex.exe" ] && [ -f "$sim" ] || { dotnet build src/ValnoNex.vbproj && dotnet build stubs/VP2StandIn/VP2StandIn.vbproj; }
run=$top/.run
mkdir -p "$run"
# --update keeps the serial-number registers that earlier runs wrote.
cp -r --update "$out"/. "$run"/
sed -i 's|<value>255.255.255.255</value>|<value>127.0.0.1</value>|' "$run/ValnoNex.exe.config"
[ -f "$run/FTD2XX_NET.devices" ] || printf 'MR500001 50101\nFTA1B2C3 50101\n' > "$run/FTD2XX_NET.devices"
mono "$sim" --port 50100 --usb 50101 "$@" &
standin=$!
trap 'kill $standin' EXIT
sleep 1
cd "$run"
# The program's saved settings stay in .run/ too.
XDG_CONFIG_HOME=$run/config XDG_DATA_HOME=$run/data mono ValnoNex.exe
