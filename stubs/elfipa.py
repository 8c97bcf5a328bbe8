#!/usr/bin/python3
# STAND-IN data: writes C:\GestGare\elfipa.txt, the scoreboard file of the fields' acquisition boxes:
# 160 records of 164 bytes (Inviato 66, Separatore 1, Ricevuto 66, PiattelliPre 29, Carrello 2). Field f
# owns records (f-1)*10+1 .. +10: the header is record +9 (Inviato columns 12-15 gara, 19-22 batteria),
# shooters 1-6 are records +2 .. +7 with their 25 targets in Ricevuto columns 35-59.
# Targets are written from letters: ordinary series 1 hit (byte 159), 0 miss (160); DT pairs
# A 1/1 (156), B 1/0 (162), C 0/1 (163), D 0/0 (161); a space is a target not shot yet.
# Usage: elfipa.py FILE CAMPO:GARA:BATTERIA:TARGETS[,TARGETS...] ...
import sys

CODES = {'1': 159, '0': 160, 'A': 156, 'B': 162, 'C': 163, 'D': 161, ' ': 32}

def main(path, fields):
    records = [bytearray(b' ' * 164) for _ in range(160)]
    for spec in fields:
        campo, gara, batteria, targets = spec.split(':', 3)
        base = (int(campo) - 1) * 10
        header = records[base + 8]
        header[11:15] = gara.rjust(4).encode()
        header[18:22] = batteria.rjust(4).encode()
        for n, shooter in enumerate(targets.split(',')):
            record = records[base + 1 + n]
            record[67 + 34:67 + 34 + 25] = bytes(CODES[c] for c in shooter.ljust(25))
    with open(path, 'wb') as f:
        f.write(b''.join(records))

if __name__ == '__main__':
    main(sys.argv[1], sys.argv[2:])
