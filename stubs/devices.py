#!/usr/bin/env python3
# Stand-in for the devices behind the two USB converters: the RS485 bus with RFID readers and
# LED price signs (bus port) and the desk RFID reader (desk port). stubs/ftd2xx.c connects each
# opened converter to 127.0.0.1:PORT; set FTD2XX_DEVICES to match, e.g.
#   FTD2XX_DEVICES="SELTATRO RFID,00000002,7001;SELTATRO RFID,00000010,7002"
# Usage: python3 stubs/devices.py [--bus-port 7001] [--desk-port 7002] [--readers 1,2] [--signs 21,22]
# Standard input, one command a line:
#   card R NUMBER   put card NUMBER on reader R (polls report it for the reader's timeout)
#   key R CODE      reader R reports key code CODE once
#   desk NUMBER     the desk reader sends NUMBER and CR LF
# Frames and replies follow protocol.md; each answered request and state change is printed.
import argparse, os, select, socket, time

LENGTHS = {191: 6, 165: 1, 193: 4, 210: 0, 177: 2, 161: 0}  # 162 ends at the 0x04


def say(*args):
    print(*args, flush=True)


def shift16(reg):
    for _ in range(16):
        reg = ((reg << 1) ^ 0x80050000 if reg & 0x80000000 else reg << 1) & 0xFFFFFFFF
    return reg


def crc(data):
    # Publics.Generate_CRC: 16-bit words through a 32-bit register, polynomial 0x8005 on top.
    if len(data) % 2:
        data = b"\0" + data
    reg = data[0] << 24 | data[1] << 16
    for i in range(2, len(data), 2):
        reg = shift16(reg | data[i] << 8 | data[i + 1])
    return shift16(reg) >> 16


def next_frame(buf):
    """Removes and returns the next whole request from buf, or None while one is incomplete."""
    while True:
        start = buf.find(b"\x01U\xaa")
        if start < 0:
            del buf[:max(0, len(buf) - 2)]
            return None
        del buf[:start]
        if len(buf) < 6:
            return None
        if buf[5] == 162:
            end = buf.find(b"\x04", 6)
            if end < 0:
                if len(buf) < 24:
                    return None
                end = 0
        else:
            end = 6 + LENGTHS.get(buf[5], -7)
        if end < 6:
            del buf[:1]
            continue
        if len(buf) < end + 3:
            return None
        if buf[end] != 4:
            del buf[:1]
            continue
        frame = bytes(buf[:end + 3])
        del buf[:end + 3]
        return frame


class Bus:
    def __init__(self, readers, signs):
        self.devices = {}
        for r in readers:
            self.devices["%02d" % r] = dict(kind="reader", timeout=20, outputs=0, lines=["", ""],
                                            card=None, until=0, polled=False, keys=[])
        for s in signs:
            self.devices["%02d" % s] = dict(kind="sign", price="0000")

    def request(self, frame):
        """Returns the reply bytes for one request, or None to stay silent."""
        if crc(frame[:-2]) != frame[-2] << 8 | frame[-1]:
            return None
        addr, cmd, data = frame[3:5].decode("latin-1"), frame[5], frame[6:-3].decode("latin-1")
        dev = self.devices.get(addr)
        if dev is None:
            return None
        name = "%s %s" % (dev["kind"], addr)
        reply_addr, payload = addr, "OK!"
        if dev["kind"] == "reader" and cmd == 191:
            reply_addr = data[:2]
            dev["timeout"] = int(data[2:4])
            self.devices[reply_addr] = self.devices.pop(addr)
            say(name, "address", reply_addr, "timeout", dev["timeout"])
        elif dev["kind"] == "reader" and cmd == 165:
            dev["outputs"] = ord(data)
            say(name, "outputs 0x%02X" % dev["outputs"])
        elif dev["kind"] == "reader" and cmd == 161:
            payload = self.poll(name, dev)
            if payload[0] != "N":
                say(name, "poll", payload)
        elif dev["kind"] == "reader" and cmd == 162 and data[:1] in ("1", "2"):
            dev["lines"][int(data[0]) - 1] = data[1:17]
            say(name, "display", data[0], repr(data[1:17]))
        elif dev["kind"] == "sign" and cmd == 193:
            dev["price"] = data
            say(name, "price", data)
        elif dev["kind"] == "sign" and cmd == 210:
            payload = "P" + dev["price"]
            say(name, "test", payload)
        elif dev["kind"] == "sign" and cmd == 177:
            self.devices[data] = self.devices.pop(addr)
            say(name, "address", data)
        else:
            return None
        reply = ("\x02U" + reply_addr + payload).encode("latin-1")
        return reply + crc(reply).to_bytes(2, "big")

    def poll(self, name, dev):
        if dev["keys"]:
            return "K%010d" % dev["keys"].pop(0)
        if dev["card"] and (not dev["polled"] or time.monotonic() < dev["until"]):
            dev["polled"] = True
            return "C" + dev["card"]
        if dev["card"]:
            dev["card"] = None
            say(name, "card removed")
        return "N0000000000"


def command(line, bus, conns):
    words = line.split()
    if len(words) == 3 and words[0] in ("card", "key") and words[1].isdigit():
        addr = "%02d" % int(words[1])
        dev = bus.devices.get(addr)
        if dev is None or dev["kind"] != "reader":
            say("no reader", addr)
        elif words[0] == "card":
            dev.update(card=words[2].rjust(10, "0")[:10], polled=False,
                       until=time.monotonic() + dev["timeout"] / 10)
            say("reader", addr, "card", dev["card"])
        elif words[2].isdigit():
            dev["keys"].append(int(words[2]))
            say("reader", addr, "key", int(words[2]))
    elif len(words) == 2 and words[0] == "desk":
        number = words[1].rjust(10, "0")[:10]
        try:
            conns["desk"].sendall(number.encode("latin-1") + b"\r\n")
            say("desk card", number)
        except (AttributeError, OSError):
            say("desk not connected")
    elif words:
        say("? card R NUMBER | key R CODE | desk NUMBER")


def main():
    ap = argparse.ArgumentParser()
    ap.add_argument("--bus-port", type=int, default=7001)
    ap.add_argument("--desk-port", type=int, default=7002)
    ap.add_argument("--readers", default="1,2")
    ap.add_argument("--signs", default="21,22")
    args = ap.parse_args()
    bus = Bus([int(x) for x in args.readers.split(",") if x], [int(x) for x in args.signs.split(",") if x])
    servers, conns, buf, typed = {}, {"bus": None, "desk": None}, bytearray(), b""
    for name, port in (("bus", args.bus_port), ("desk", args.desk_port)):
        s = socket.socket()
        s.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        s.bind(("127.0.0.1", port))
        s.listen(1)
        servers[s] = name
    say("listening: bus %d, desk %d" % (args.bus_port, args.desk_port))
    stdin_open = True
    while True:
        watch = list(servers) + [c for c in conns.values() if c] + ([0] if stdin_open else [])
        for r in select.select(watch, [], [])[0]:
            if r == 0:
                chunk = os.read(0, 1024)
                stdin_open = bool(chunk)
                typed += chunk
                while b"\n" in typed:
                    line, typed = typed.split(b"\n", 1)
                    command(line.decode("latin-1"), bus, conns)
            elif r in servers:
                name = servers[r]
                if conns[name]:
                    conns[name].close()
                conns[name] = r.accept()[0]
                if name == "bus":
                    buf.clear()
                say(name, "connected")
            elif r in conns.values():  # not one that a newer connection replaced
                name = "bus" if r is conns["bus"] else "desk"
                try:
                    data = r.recv(4096)
                except OSError:
                    data = b""
                if not data:
                    r.close()
                    conns[name] = None
                    say(name, "closed")
                elif name == "bus":
                    buf += data
                    frame = next_frame(buf)
                    while frame:
                        reply = bus.request(frame)
                        if reply:
                            try:
                                r.sendall(reply)
                            except OSError:
                                pass
                        frame = next_frame(buf)


if __name__ == "__main__":
    main()
