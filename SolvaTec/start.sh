#!/bin/sh
# Starts SolvaTec (built with `dotnet build SolvaTec/src/SolvaTec.vbproj`) on this machine
# with the stand-ins of stubs/ where it looks for them: devcon beside the program, systeminfo
# and xdg-open on PATH, the SMTP stand-in on port 587 named in SolvaTec.exe.config.
# Needs DISPLAY (an X server, e.g. Xvfb). Mail lands in $SMTP_MAILDIR, URLs in $XDG_OPEN_LOG.
root=$(cd "$(dirname "$0")/.." && pwd)
bin=$root/SolvaTec/src/bin/Debug/net48
for arch in x64 x86; do
    mkdir -p "$bin/devcon/$arch" && ln -sf "$root/stubs/devcon/devcon.exe" "$bin/devcon/$arch/devcon.exe"
done
sed -i 's|<value>smtp.gmail.com</value>|<value>localhost</value>|' "$bin/SolvaTec.exe.config"
"$root/stubs/smtp/server.py" >> /tmp/smtp-standin.log 2>&1 &
sleep 2
PATH="$root/stubs:$PATH" MONO_IOMAP=all exec mono "$bin/SolvaTec.exe" "$@"
