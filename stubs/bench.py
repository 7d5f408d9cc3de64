#!/usr/bin/env python3
"""Stand-in for the measuring bench of DC_UNI_ADJ2: the projector (TCP), the CL-200A
chroma meter heads (serial, one pty) and the PLC that carries a head along the 13
positions (serial, one pty, Modbus ASCII). Not the devices: a small model of them that
keeps their state (pattern shown, stage target and reached position, each head's latched
reading) and computes every answer from it.

    python3 stubs/bench.py EXE_DIR

reads EXE_DIR/DC_UNI_ADJ2.ini ([Param] PORT, [File] Setting.ini) and the Setting.ini it
names ([COMM] T10/CL200 and PLC: the paths where the ptys are linked). A control port at
PORT + 1 takes one line a connection, for tests and tries:
    state            -> pattern, stage target, reached position, count of CONFIRM reads
    skew F N         -> the next N measurement replies give F times the EV latched
    bcc N            -> the next N CL-200A replies carry a wrong BCC
    status C N       -> the next N measurement replies carry error character C
    delay S          -> the stage takes S seconds to reach a new target (default 1)
"""
import configparser, math, os, random, selectors, socket, sys, time, tty

STX, ETX = b"\x02", b"\x03"
# chromaticity of each primary, and how its luminance falls off from the centre
PRIMARIES = {"R": (0.640, 0.330, 200.0, 0.20, 0.04),
             "G": (0.300, 0.600, 600.0, 0.30, -0.03),
             "B": (0.150, 0.060, 60.0, 0.40, 0.06)}
PATTERNS = {0x21: "R", 0x20: "G", 0x22: "B", 0x23: "W", 0x24: "K", 0x00: "OFF"}


def read_ini(path):
    cp = configparser.ConfigParser(interpolation=None, strict=False)
    with open(path, encoding="utf-8-sig", errors="replace") as f:
        cp.read_string(f.read())
    return cp


def local(base, p):
    p = p.replace("\\", "/")
    return p if p.startswith("/") else os.path.normpath(os.path.join(base, p))


class Bench:
    def __init__(self):
        self.pattern = "OFF"
        self.target = 0
        self.reached = 0
        self.move_at = 0.0
        self.delay = 1.0
        self.confirms = 0
        self.latched = {}
        self.skew = (1.0, 0)
        self.bad_bcc = 0
        self.status = (" ", 0)

    # --- the screen and the heads -------------------------------------------------
    def stage(self):
        if self.target != self.reached and time.time() >= self.move_at:
            self.reached = self.target
        return self.reached

    def reading(self, head):
        """EV, x, y that head reads now under the pattern shown."""
        pos = self.stage() - 1 if self.stage() > 0 else head
        u = (pos - 6) / 6.0
        X = Y = Z = 0.0
        for name, (x, y, lum, fall, tilt) in PRIMARIES.items():
            if self.pattern in (name, "W"):
                Yp = lum * (1 - fall * u * u) * (1 + tilt * u) * random.uniform(0.998, 1.002)
                X += x * Yp / y
                Y += Yp
                Z += (1 - x - y) * Yp / y
        if Y <= 0:
            return 0.0, 0.0, 0.0
        return Y, X / (X + Y + Z), Y / (X + Y + Z)

    # --- CL-200A -----------------------------------------------------------------
    @staticmethod
    def bcc(body):
        v = 0
        for c in body + ETX:
            v ^= c
        return b"%02X" % v

    @staticmethod
    def field(v):
        """sign, 4-digit mantissa, exponent digit: v = mantissa * 10^(e - 4)"""
        if v <= 0:
            return b"+00000"
        e = max(0, min(9, math.floor(math.log10(v)) + 1))
        m = int(round(v / 10 ** (e - 4)))
        if m > 9999:
            e, m = e + 1, int(round(m / 10))
        return b"+%04d%d" % (m, e)

    def cl200(self, frame):
        if not (frame.startswith(STX) and len(frame) >= 4 and frame[-3:-2] == ETX):
            return None
        body = frame[1:-3]
        if self.bcc(body) != frame[-2:]:
            return None
        head, cmd = body[:2], body[2:4]
        if cmd == b"54":
            reply = head + b"54" + b"1   "
        elif cmd == b"55" or (head == b"99" and cmd == b"40"):
            if cmd == b"40":
                for h in range(13):
                    self.latched[h] = self.reading(h)
            return None
        elif cmd == b"40" and int(head) < 13:
            reply = head + b"40" + b"1  0"
        elif cmd == b"02" and int(head) < 13:
            ev, x, y = self.latched.get(int(head), (0.0, 0.0, 0.0))
            f, n = self.skew
            if n > 0:
                self.skew, ev = (f, n - 1), ev * f
            c, n = self.status
            if n > 0:
                self.status = (c, n - 1)
            else:
                c = " "
            reply = head + b"02" + b"1" + c.encode() + b"10" + self.field(ev) + self.field(x) + self.field(y)
        else:
            return None
        check = self.bcc(reply)
        if self.bad_bcc > 0:
            self.bad_bcc -= 1
            check = b"%02X" % (int(check, 16) ^ 0x55)
        return STX + reply + ETX + check + b"\r\n"

    # --- PLC (Modbus ASCII) ------------------------------------------------------
    @staticmethod
    def lrc(hexbody):
        return b"%02X" % ((-sum(bytes.fromhex(hexbody.decode()))) & 0xFF)

    def plc(self, frame):
        if not frame.startswith(b":") or len(frame) < 7:
            return None
        body, check = frame[1:-2], frame[-2:]
        try:
            if self.lrc(body) != check.upper():
                return None
            data = bytes.fromhex(body.decode())
        except ValueError:
            return None
        addr, func = data[0], data[1]
        reg = int.from_bytes(data[2:4], "big") if len(data) >= 4 else -1
        val = int.from_bytes(data[4:6], "big") if len(data) >= 6 else -1
        moving = self.stage() != self.target
        if func == 0x01 and reg == 0x0B20 and val == 1:
            out = bytes([addr, 1, 1, 0 if moving else 1])
        elif func == 0x06 and reg == 0x1000:
            if not 1 <= val <= 13:
                out = bytes([addr, 0x86, 3])
            else:
                self.target, self.move_at = val, time.time() + self.delay
                out = data[:6]
        elif func == 0x03 and reg == 0x1000 and val == 2:
            self.confirms += 1
            out = bytes([addr, 3, 4]) + self.target.to_bytes(2, "big") + self.stage().to_bytes(2, "big")
        elif func in (0x01, 0x03, 0x06):
            out = bytes([addr, func | 0x80, 2])
        else:
            out = bytes([addr, func | 0x80, 1])
        h = out.hex().upper().encode()
        return b":" + h + self.lrc(h) + b"\r\n"

    # --- projector ---------------------------------------------------------------
    def projector(self, cmd):
        ok = len(cmd) == 8 and cmd[:6] == b"\x03\xcc\x00\x00\x02\x00" and sum(cmd[:7]) & 0xFF == cmd[7] \
            and cmd[6] in PATTERNS
        if ok:
            self.pattern = PATTERNS[cmd[6]]
        reply = bytes([0x23 if ok else 0xA3, 0xCC, 0, 0, 2, 0, 0])
        return reply + bytes([sum(reply) & 0xFF])

    def control(self, line):
        w = line.split()
        if w and w[0] == "skew":
            self.skew = (float(w[1]), int(w[2]))
        elif w and w[0] == "bcc":
            self.bad_bcc = int(w[1])
        elif w and w[0] == "status":
            self.status = (w[1][:1], int(w[2]))
        elif w and w[0] == "delay":
            self.delay = float(w[1])
        return "pattern %s target %d reached %d confirms %d\n" % (self.pattern, self.target, self.stage(), self.confirms)


def open_pty(link):
    master, slave = os.openpty()
    tty.setraw(slave)
    if os.path.lexists(link):
        os.unlink(link)
    os.symlink(os.ttyname(slave), link)
    os.set_blocking(master, False)
    return master, slave


def main():
    base = os.path.abspath(sys.argv[1] if len(sys.argv) > 1 else ".")
    ini = read_ini(os.path.join(base, "DC_UNI_ADJ2.ini"))
    port = int(ini.get("Param", "PORT", fallback="43728"))
    setting = read_ini(local(base, ini.get("File", "Setting.ini")))
    bench = Bench()
    sel = selectors.DefaultSelector()
    ptys = {}
    for key, handler in (("T10/CL200", bench.cl200), ("PLC", bench.plc)):
        master, slave = open_pty(setting.get("COMM", key))
        ptys[master] = (handler, slave, bytearray())
        sel.register(master, selectors.EVENT_READ, "pty")
    for p, kind in ((port, "pj"), (port + 1, "ctl")):
        srv = socket.socket()
        srv.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        srv.bind(("127.0.0.1", p))
        srv.listen(4)
        sel.register(srv, selectors.EVENT_READ, kind)
    print("bench ready: projector 127.0.0.1:%d, control %d" % (port, port + 1), flush=True)
    while True:
        for k, _ in sel.select():
            if k.data == "pty":
                handler, _, buf = ptys[k.fd]
                try:
                    buf += os.read(k.fd, 4096)
                except OSError:
                    continue
                while b"\r\n" in buf:
                    i = buf.index(b"\r\n") + 2
                    frame = bytes(buf[:i - 2])
                    del buf[:i]
                    reply = handler(frame)
                    if reply:
                        os.write(k.fd, reply)
            else:
                conn, _ = k.fileobj.accept()
                conn.settimeout(5)
                try:
                    if k.data == "pj":
                        cmd = b""
                        while len(cmd) < 8:
                            part = conn.recv(8 - len(cmd))
                            if not part:
                                break
                            cmd += part
                        conn.sendall(bench.projector(cmd))
                        time.sleep(0.05)
                    else:
                        conn.sendall(bench.control(conn.makefile().readline()).encode())
                except (OSError, ValueError, IndexError):
                    pass
                conn.close()


if __name__ == "__main__":
    main()
