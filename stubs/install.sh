#!/bin/sh
# Stand-in for the installer, which is not part of this project: lays out an installed program
# (a copy of stubs/program.mde) and a blank data template for each trial kind under
# stubs/installed, and writes the installation keys that src/lancher.vb reads into Mono's
# registry store in the folder that MONO_REGISTRY_PATH names.
set -e
stubs=$(cd "$(dirname "$0")" && pwd)
installed=$stubs/installed
key=${MONO_REGISTRY_PATH:?MONO_REGISTRY_PATH names the registry folder}/LocalMachine/software/openttm
mkdir -p "$installed" "$key/apppath" "$key/appdatapath"

value() { printf '<value name="%s"\ntype="string">%s</value>\n' "$1" "$2"; }

{ echo '<values>'
  value InstallPath "$installed"; value DbSourcePath "$installed"; value Version 1.0
  echo '</values>'; } > "$key/values.xml"
echo '<values>' > "$key/apppath/values.xml"
echo '<values>' > "$key/appdatapath/values.xml"
for kind in agility obedience ckc-agility ckc-obedience herding conformation; do
    cp -p "$stubs/program.mde" "$installed/$kind.mde"
    : > "$installed/$kind.mdb"
    value "$kind" "$installed/$kind.mde" >> "$key/apppath/values.xml"
    value "$kind" "$installed/$kind.mdb" >> "$key/appdatapath/values.xml"
done
echo '</values>' >> "$key/apppath/values.xml"
echo '</values>' >> "$key/appdatapath/values.xml"
