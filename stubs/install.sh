#!/usr/bin/env bash
# Stand-in for the product's Windows installer: what it does to the registry on a fresh install, in Mono's file
# registry (HKLM\SOFTWARE\SYLEZA\PikaOne under $MONO_REGISTRY_PATH, default /etc/mono/registry). It writes Company,
# Name and the fresh-install trial marker, never a serial, and leaves a key that exists as it is.
# Use: stubs/install.sh [company] [name]
set -eu
key=${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/syleza/pikaone
if [ -e "$key" ]; then echo "already installed: $key"; exit 0; fi
mkdir -p "$key"
cat > "$key/values.xml" <<XML
<values><value name="Company" type="string">${1:-Company}</value><value name="Name" type="string">${2:-User}</value><value name="Haka" type="string">25147584</value></values>
XML
echo "installed: $key"
