#!/usr/bin/env bash
# Writes registry settings under HKLM\Software\Wow6432Node\Auto Import - Folder\<SUBKEY> into the
# Mono registry named by MONO_REGISTRY_PATH (a SUBKEY that starts with HKEY_ is a whole key).
#   Usage: settings.sh SUBKEY NAME=VALUE ...
set -euo pipefail
: "${MONO_REGISTRY_PATH:?set MONO_REGISTRY_PATH first}"
key="HKEY_LOCAL_MACHINE\\Software\\Wow6432Node\\Auto Import - Folder\\$1"
[[ $1 == HKEY_* ]] && key=$1
shift
code=""
for pair in "$@"; do
  name=${pair%%=*}; value=${pair#*=}
  code+="Microsoft.Win32.Registry.SetValue(@\"${key//\"/\"\"}\", @\"${name//\"/\"\"}\", @\"${value//\"/\"\"}\");"
done
csharp -e "$code"
