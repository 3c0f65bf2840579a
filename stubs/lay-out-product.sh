#!/usr/bin/env bash
# Lays out a stand-in installed product for XamUpdate: its installation, template, database and
# data folders under DIR, the stand-in programs (copies of XamStub.exe) under the product's names,
# and the registry values in Mono's registry ($MONO_REGISTRY_PATH, else /etc/mono/registry, for
# HKLM; $HOME/.mono/registry for HKCU).
# Usage: stubs/lay-out-product.sh DIR YEAR SUBJECT     e.g. stubs/lay-out-product.sh /tmp/xam 2024 M
set -eu
dir=$(realpath -m "$1") year=$2 subject=$3
here=$(cd "$(dirname "$0")" && pwd)
codes=EMPCBJHWGVTZ
names=(English Mathematics Physics Chemistry Biology Japanese History WorldHistory Geography Civics Earth General)
prefix=${codes%%"$subject"*}
name=${names[${#prefix}]}
yy=${year:2:2}

mkdir -p "$dir/Install" "$dir/Template" "$dir/Database" "$dir/Data"
for program in "Xam$yy${subject}_S.exe" "WebUpdate$subject.exe" caclsmdb.exe; do
  cp "$here/XamStub/bin/Release/net48/XamStub.exe" "$dir/Install/$program"
done

key=software/lanrilor/xam$year/$(echo "$name" | tr A-Z a-z)
hklm=${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/$key
mkdir -p "$hklm"
cat > "$hklm/values.xml" <<XML
<values>
<value name="InstallDir" type="string">$dir/Install</value>
<value name="TempDir" type="string">$dir/Template</value>
<value name="DatabaseDir" type="string">$dir/Database</value>
<value name="DataDir$yy" type="string">$dir/Data</value>
</values>
XML
echo "Laid out Xam$year $name in $dir"
