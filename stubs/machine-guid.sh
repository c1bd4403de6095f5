#!/bin/sh
# Stand-in for the Windows registry value HKLM\SOFTWARE\Microsoft\Cryptography\MachineGuid, which
# HardwareFingerprint reads: Mono keeps HKLM under /etc/mono/registry, so the value is written
# there once, from this Linux machine's own ID (/etc/machine-id).
dir=/etc/mono/registry/LocalMachine/software/microsoft/cryptography
[ -f "$dir/values.xml" ] && exit 0
id=$(cat /etc/machine-id 2>/dev/null || hostname | md5sum | cut -c1-32)
guid=$(echo "$id" | sed -E 's/^(.{8})(.{4})(.{4})(.{4})(.{12}).*/\1-\2-\3-\4-\5/')
SUDO=$(command -v sudo || true)
$SUDO mkdir -p "$dir"
printf '<values>\n<value name="MachineGuid" type="string">%s</value>\n</values>\n' "$guid" | $SUDO tee "$dir/values.xml" >/dev/null
