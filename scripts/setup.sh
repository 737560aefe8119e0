#!/usr/bin/env bash
# Installs what GALROVIK needs to build and run (Debian's mono-complete, xvfb, xdg-utils, the
# icewm window manager and tray, Thai fonts) where it is missing, then builds the program, its
# tests and the stand-ins in stubs/.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xdg-open >/dev/null || ! command -v icewm >/dev/null; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  apt-get install -y -qq mono-complete xvfb xauth xdg-utils icewm fonts-thai-tlwg >/dev/null
fi
dotnet build GALROVIK.slnx -nologo -v quiet -clp:ErrorsOnly
