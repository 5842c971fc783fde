#!/usr/bin/env bash
# Installs what the build and the tests need (Debian's packages; the .NET SDK is on the machine),
# builds the program and its tests, and runs the tests under Xvfb.
set -eu
cd "$(dirname "$0")/.."
sudo=; [ "$(id -u)" = 0 ] || sudo=sudo
$sudo apt-get update -q
DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -q mono-complete xvfb xauth libgl1-mesa-dri \
    libglx-mesa0 libvlc-dev vlc-plugin-base libsndfile1-dev fonts-dejavu-core ffmpeg gcc > /dev/null
dotnet build tests/KMediaCenter.Tests
cd tests/KMediaCenter.Tests/bin/Debug
status=0
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x720x24" \
    mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    KMediaCenter.Tests.dll -parallel none -noshadow -xml results.xml || status=$?
python3 -c "import xml.etree.ElementTree as E; a = E.parse('results.xml').getroot()[0]; print(a.get('passed'), 'passed,', int(a.get('failed')) + int(a.get('errors')), 'failed')"
exit $status
