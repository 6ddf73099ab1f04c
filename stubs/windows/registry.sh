#!/bin/sh
# Stand-in for the registry keys that every Windows machine has and that the licence check
# (modLicenseFunctions.GetComputerInfo) reads. Writes them into Mono's registry store with this
# machine's own values: host name, processor, speed and an id taken from /etc/machine-id.
# It stores no licence key.
set -e
root=${MONO_REGISTRY_ROOT:-/etc/mono/registry}/LocalMachine
name=$(hostname | tr '[:lower:]' '[:upper:]')
cpu=$(uname -m)
mhz=$(awk -F: '/cpu MHz/ { printf "%d", $2; exit }' /proc/cpuinfo)
id=$(cut -c1-20 /etc/machine-id 2>/dev/null | tr '[:lower:]' '[:upper:]')
key() { mkdir -p "$root/$1"; printf '<values>%s</values>\n' "$2" > "$root/$1/values.xml"; }
value() { printf '<value name="%s" type="%s">%s</value>' "$1" "$2" "$3"; }
key system/currentcontrolset/control/computername/computername "$(value ComputerName string "$name")"
key system/currentcontrolset/control/computername/activecomputername "$(value ComputerName string "$name")"
key hardware/description/system/centralprocessor/0 "$(value Identifier string "$cpu")$(value '~MHz' int "${mhz:-0}")"
key software/microsoft/windows/currentversion "$(value ProductID string "${id:-0}")"
key "software/microsoft/windows nt/currentversion" "$(value ProductID string "${id:-0}")"
