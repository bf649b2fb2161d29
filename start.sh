#!/bin/bash
# Builds and starts SPC30 with the stand-in GPS unit and update server (stubs/); "start.sh test" runs the tests.
set -e
cd "$(dirname "$0")"
# Mono's SerialPort sets DTR/RTS with an ioctl that a pseudo-terminal refuses: map that call to isatty.
export MONO_CONFIG=$(mktemp)
trap 'rm -f "$MONO_CONFIG"' EXIT
sed 's|<configuration>|&\n\t<dllmap dll="MonoPosixHelper"><dllentry dll="libc.so.6" name="set_signal" target="isatty"/></dllmap>|' \
    /etc/mono/config > "$MONO_CONFIG"
if [ "$1" = test ]; then
    # A form made before the X display answers fails for the whole test run: wait for it first.
    timeout 30 bash -c 'until xdotool getdisplaygeometry; do sleep 1; done' > /dev/null 2>&1 ||
        { echo "No X display answers at DISPLAY=$DISPLAY"; exit 1; }
    dotnet test tests "${@:2}"
    exit
fi
port=${SPC30_PORT:-/dev/ttyUSB0}
dotnet build src -v q -nologo
dotnet build stubs -v q -nologo
exec 3> >(exec mono stubs/bin/Debug/net48/Stubs.exe "$port" "${SPC30_MODEL:-TSTYA100}" "${SPC30_VERSION:-0110}" \
    "${SPC30_MEMORY:-/tmp/spc30-unit}" stubs/updates 8931)
stubs=$!
until [ -e "$port" ]; do kill -0 $stubs; sleep 0.2; done
http_proxy=http://127.0.0.1:8931 mono src/bin/Debug/net48/SPC30.exe || true
exec 3>&-
wait $stubs
