#!/usr/bin/env bash
# STAND-IN files of 001's computer, under the literal Windows names the code opens (a backslash is an
# ordinary file-name character here), in the working folder DIR:
#   C:\GestGare\GestGare.mdb   the competition database (SQLite for stubs/AccessEngine, from access/gestgare.sql)
#   C:\GestGare\SetUpGG.dat    line 1 the ServerDati record: Drive 2-3 "C:", Path 4-183, AbilLive 470,
#                              SocietaLive 472-475 "GG01" (licence code), SourceLive 476; lines 2-5 the EP
#                              settings: GloEPMode, GloEP001C, xDataBaseEp, XDataBaseEpC
#   C:\GestGare\watchdog.txt   the watchdog file
#   C:\GestGare\elfipa.txt     the scoreboard file (elfipa.py)
#   C:\GestGare\EP0001.mdb, EP0001C.mdb   the electronic-scoring databases (ep0001.sql)
#   C:\GestGare\fennotro\societa.mdb      the society register (access/societa.sql)
# Usage: prepara-001.sh DIR [SOURCE F|A|E] [EPMODE] [EP001C]
set -eu
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
dir=$1; src=${2:-F}; epmode=${3:-0}; ep001c=${4:-0}
mkdir -p "$dir" && cd "$dir"
rm -f 'C:\GestGare\GestGare.mdb' 'C:\GestGare\EP0001.mdb' 'C:\GestGare\EP0001C.mdb'
sqlite3 'C:\GestGare\GestGare.mdb' < "$here/access/gestgare.sql"
sqlite3 'C:\GestGare\EP0001.mdb' < "$here/ep0001.sql"
sqlite3 'C:\GestGare\EP0001C.mdb' < "$here/ep0001.sql"
rm -f 'C:\GestGare\fennotro\societa.mdb'
sqlite3 'C:\GestGare\fennotro\societa.mdb' < "$here/access/societa.sql"
printf '%1s%-2s%-180s%-286s%1s%1s%-4s%1s%-103s\r\n%s\r\n%s\r\n%s\r\n%s\r\n' 'S' 'C:' '\GestGare\GestGare.mdb' '' 1 1 GG01 "$src" '' \
  "$epmode" "$ep001c" 'C:\GestGare\EP0001.mdb' 'C:\GestGare\EP0001C.mdb' > 'C:\GestGare\SetUpGG.dat'
printf '00' > 'C:\GestGare\watchdog.txt'
# Field 1: competition 15 (FO), field 2: competition 16 (DT), field 3 is disabled in ACQBOX, field 4 has no competition.
/usr/bin/python3 "$here/elfipa.py" 'C:\GestGare\elfipa.txt' '1:15:1:1101111011,1111111111111111111111111,' \
  '2:16:1:ABCDABA,AAD' '3:15:1:1111'
