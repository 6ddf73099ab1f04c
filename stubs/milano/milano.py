#!/usr/bin/env python3
"""Stand-in for a Milano audio codec on a serial line (not the device; no audio, no ISDN).

It opens a pseudo-terminal, publishes its slave side at the path given on the command line
(point the kernel32 stand-in's COMn setting at it) and answers the frames that the service's
clsZMilano sends: <STX> chain(3) code(3) length(3) payload <ETX>. Every write (odd code, and the
dial, autodial and hang-up commands 003-006) is acknowledged with <ACK>; every read N answers
with the value last written by N+1, in the read reply's own layout, plain defaults before any
write. Dial commands move the eight line states (Connecting, then Active; Ready after hang-up),
which the status reply (001) reports.

    python3 milano.py /tmp/milano-com1 [--chain 1]
"""
import argparse
import os
import select
import tty

STX, ETX, ACK, CR = "\x02", "\x03", "\x06", "\r"
COMPRESSION = ["apt-X16", "Eapt-X16", "Eapt-X20", "Eapt-X24"]
AUDIO_MODE = ["Stereo", "Worldnet monofill", "Dual Mono"]


class Milano:
    def __init__(self, chain):
        self.chain = "%03d" % chain
        self.revision = "V1.23"
        self.network_mode = "0"
        self.lines = ["1"] * 8
        # one-digit and fixed-width settings, keyed by their read code
        self.values = {"008": "000000", "010": "00", "018": "0", "022": "10", "028": "0",
                       "030": "0", "032": "0", "034": "0", "036": "0", "038": "0"}
        self.redial, self.front_input = "0", "1"
        self.current_speed, self.default_speed = "1", "1"
        self.ldns = [""] * 8
        self.spids = [""] * 8
        # speed dials: index -> (name, settings and numbers as the 017 write carries them)
        self.speed_dials = {i: ("Studio %d" % (i + 1), "100103" + "55501%02d" % i + CR + CR * 7)
                            for i in range(4)}

    def frame(self, code, payload="", ack=False):
        return STX + self.chain + code + "%03d" % len(payload) + payload + (ACK if ack else "") + ETX

    def status(self):
        bitrate = "128" if self.current_speed == "1" else "112"
        words = "%s %s %s" % (COMPRESSION[int(self.values["030"])], AUDIO_MODE[int(self.values["032"])], bitrate)
        reply = self.network_mode + "00" + words + " " + "".join(self.lines)
        # a line reported as Connecting is Active by the next report
        self.lines = ["2" if s == "3" else s for s in self.lines]
        return reply

    def dial(self, line):
        if 1 <= line <= 8:
            self.lines[line - 1] = "3"

    def handle(self, code, payload):
        """Returns the reply to one frame, or None for a frame it does not know."""
        if code == "000":
            return self.frame(code, self.revision)
        if code == "001":
            return self.frame(code, self.status())
        if code == "014":
            last = max(self.speed_dials) + 1 if self.speed_dials else 0
            names = [self.speed_dials.get(i, ("", ""))[0] for i in range(last)]
            return self.frame(code, CR.join(names))
        if code == "016":
            name, rest = self.speed_dials.get(int(payload[:2] or 0), ("", CR * 8))
            return self.frame(code, name + CR + rest)
        if code == "020":
            return self.frame(code, self.current_speed + self.default_speed)
        if code == "012":
            return self.frame(code, self.redial + "0" + self.front_input)
        if code in ("024", "026"):
            return self.frame(code, CR.join(self.ldns if code == "024" else self.spids))
        if code in self.values:
            return self.frame(code, self.values[code])
        return self.write(code, payload)

    def write(self, code, payload):
        read = "%03d" % (int(code) - 1)
        if code == "003":
            self.dial(int(payload[:1] or 0))
        elif code == "004":
            _, rest = self.speed_dials.get(int(payload[:2] or 0), ("", ""))
            numbers = rest[6:].split(CR)[:8]
            for line, number in enumerate(numbers, 1):
                if number:
                    self.dial(line)
        elif code == "005":
            line = int(payload[:1] or 0)
            if 1 <= line <= 8:
                self.lines[line - 1] = "1"
        elif code == "006":
            self.lines = ["1"] * 8
        elif code == "013":
            self.redial, self.front_input = payload[:1], payload[1:2]
        elif code == "017":
            name, _, rest = payload[2:].partition(CR)
            self.speed_dials[int(payload[:2])] = (name, rest)
        elif code == "021":
            self.default_speed, self.current_speed = payload[:1], payload[1:2]
        elif code in ("025", "027"):
            values = (payload.split(CR) + [""] * 8)[:8]
            if code == "025":
                self.ldns = values
            else:
                self.spids = values
        elif read in self.values and len(payload) == len(self.values[read]):
            self.values[read] = payload
        else:
            return None
        return self.frame(code, ack=True)


def serve(path, chain):
    master, slave = os.openpty()
    tty.setraw(slave)
    if os.path.lexists(path):
        os.remove(path)
    os.symlink(os.ttyname(slave), path)
    codec = Milano(chain)
    pending = ""
    try:
        while True:
            select.select([master], [], [])
            pending += os.read(master, 4096).decode("latin-1")
            while ETX in pending:
                piece, pending = pending.split(ETX, 1)
                piece = piece[piece.find(STX) + 1:] if STX in piece else piece
                if len(piece) < 9 or piece[:3] != codec.chain:
                    continue
                reply = codec.handle(piece[3:6], piece[9:])
                if reply:
                    os.write(master, reply.encode("latin-1"))
    finally:
        os.remove(path)


if __name__ == "__main__":
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("path", help="where the serial line's device is published")
    parser.add_argument("--chain", type=int, default=1, help="the codec's chain index")
    arguments = parser.parse_args()
    serve(arguments.path, arguments.chain)
