#!/usr/bin/env bash
# One place for the suite: install, stand-in services, build, tests, and each program's start.
#   bash run.sh test     install what is missing, start the stand-ins, build every part, run every test
#   bash run.sh 001 [F|A|E] [EPMODE]   the same set-up, then 001 in .run/001 on fresh stand-in files
#   bash run.sh 002      the same set-up, then 002's example (DownloadMySQL, then ElencoGare) in .run/002
set -eu
top=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
cd "$top"
run="$top/.run"

setup() {
  if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v mariadbd >/dev/null \
     || ! /usr/bin/python3 -c 'import pyftpdlib, OpenSSL' 2>/dev/null || ! command -v sqlite3 >/dev/null || ! command -v zip >/dev/null || ! command -v ip >/dev/null || ! command -v pdftotext >/dev/null || [ ! -f /usr/share/fonts/truetype/dejavu/DejaVuSans.ttf ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel xvfb xauth mariadb-server mariadb-client \
      python3-pyftpdlib python3-openssl sqlite3 zip openssl iproute2 fonts-dejavu-core poppler-utils >/dev/null
  fi
  bash stubs/services.sh
}

build() {
  for p in tests/*/*.csproj tests/*/*.vbproj; do
    [ -e "$p" ] && dotnet build -nologo -v q "$p"
  done
  dotnet build -nologo -v q 002_DemoButtons/src/DemoButtons.csproj
}

# A program on this display, or on Xvfb where there is none.
start() {
  if [ -n "${DISPLAY:-}" ]; then exec mono "$@"; else exec xvfb-run -a -s "-screen 0 1600x1000x24" mono "$@"; fi
}

# A test assembly under Mono and Xvfb, with the runner beside it so that the forms' StartupPath is the
# test's folder; its counts add up to the closing line.
passed=0; failed=0
xunit() {
  local dll=$1 xml="$run/$(basename "$1" .dll).xml"
  cp "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.* "$(dirname "$dll")/"
  xvfb-run -a -s "-screen 0 1600x1000x24" mono "$(dirname "$dll")/xunit.console.exe" "$dll" -parallel none -noshadow -appdomains denied -xml "$xml" || true
  if [ -f "$xml" ]; then
    local t f
    t=$(grep -o 'total="[0-9]*"' "$xml" | head -1 | tr -dc 0-9)
    f=$(( $(grep -o 'failed="[0-9]*"' "$xml" | head -1 | tr -dc 0-9) + $(grep -o 'errors="[0-9]*"' "$xml" | head -1 | tr -dc 0-9) ))
    passed=$((passed + t - f)); failed=$((failed + f))
  else
    failed=$((failed + 1))
  fi
}

case "${1:-}" in
  test)
    setup; build
    rm -f "$run"/*.xml
    for d in tests/*/; do
      n=$(basename "$d")
      for dll in "$d"bin/Debug/net48/"$n".dll; do [ -f "$dll" ] && xunit "$dll"; done
    done
    echo "$passed passed, $failed failed"
    [ "$failed" = 0 ]
    ;;
  001)
    setup; build
    bash stubs/prepara-001.sh "$run/001" "${2:-F}" "${3:-0}"
    cd "$run/001"
    start "$top/001_GestGareLive/src/bin/Debug/net48/GestGareLive.exe"
    ;;
  002)
    setup; build
    mkdir -p "$run/002" && cd "$run/002"
    [ -f '\GestGare.mdb' ] || sqlite3 '\GestGare.mdb' < "$top/stubs/access/demobuttons.sql"
    start "$top/002_DemoButtons/src/bin/Debug/net48/DemoButtons.exe"
    ;;
  *) sed -n '2,6p' "$0"; exit 2 ;;
esac
