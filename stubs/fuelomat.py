# Stand-in for the Fuelomat fuel terminal on a serial port (protocol.md "Fuelomat").
# Start (as root, socat installed): python3 stubs/fuelomat.py [--link /dev/ttyUSB7] ID:PUMP [ID:PUMP ...]
# socat makes a pseudo-terminal pair; the program opens the --link end (pick it in ComboComFuelomat; Mono needs
# LD_PRELOAD of the ptyshim.c library to open it). Each line typed on stdin as "ID PUMP" adds a record.
import argparse
import os
import select
import shutil
import signal
import subprocess
import sys
import tempfile
import time
import tty


def record(number, ident, pump, stamp):
    # Characters 0-7 record number, 8-17 id (right-aligned), 18-31 date and time, 46-47 pump; 75 in all.
    return "%08d%10s%s%s%02d%s;" % (number, ident, stamp, "0" * 14, pump, "0" * 26)


def add(records, ident, pump):
    ident, pump = ident.strip(), int(pump)
    if not ident or len(ident) > 10 or not 0 <= pump <= 99:
        raise ValueError
    records.append((ident, pump, time.strftime("%Y%m%d%H%M%S")))
    print("record %d: id %s pump %d" % (len(records), ident, pump), flush=True)


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--link", default="/dev/ttyUSB7")
    p.add_argument("records", nargs="*", metavar="ID:PUMP")
    a = p.parse_args()
    records = []
    for r in a.records:
        try:
            add(records, *r.split(":", 1))
        except (TypeError, ValueError):
            p.error("records are ID:PUMP, the id 1 to 10 characters, the pump 0 to 99")

    own = os.path.join(tempfile.mkdtemp(), "fuelomat")
    socat = subprocess.Popen(["socat", "pty,raw,echo=0,link=" + a.link, "pty,raw,echo=0,link=" + own])
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    try:
        while not os.path.exists(own) or not os.path.exists(a.link):
            if socat.poll() is not None:
                sys.exit("socat ended")
            time.sleep(0.1)
        fd = os.open(own, os.O_RDWR | os.O_NOCTTY)
        tty.setraw(fd)
        print("Fuelomat on %s" % a.link, flush=True)
        serve(fd, records)
    except KeyboardInterrupt:
        pass
    finally:
        socat.terminate()
        socat.wait()
        shutil.rmtree(os.path.dirname(own), ignore_errors=True)


def serve(fd, records):
    inputs = [fd, 0]
    line = typed = ""
    sent = 0      # records sent since SENDATA
    reported = 0  # records SENDATA announced; YES forgets these
    while True:
        for src in select.select(inputs, [], [])[0]:
            if src == 0:
                text = os.read(0, 4096).decode("utf-8", "replace")
                if not text:
                    inputs.remove(0)  # stdin closed: keep serving the port
                *lines, typed = (typed + text).split("\n")
                for t in filter(str.strip, lines):
                    try:
                        add(records, *t.split(None, 1))
                    except (TypeError, ValueError):
                        print("type ID PUMP, the id 1 to 10 characters, the pump 0 to 99", flush=True)
                continue
            for ch in os.read(fd, 256).decode("ascii", "replace"):
                if ch == "w" and not line:
                    request, reply = "w", "w%"
                elif ch != "\r":
                    line += ch
                    continue
                else:
                    request, line = line, ""
                    if request.startswith("LOGIN "):
                        reply = "Ok;"
                    elif request == "SENDATA":
                        sent, reported = 0, len(records)
                        reply = "STATUS00".ljust(30, "0") + "%04d;" % (reported + 1)
                    elif request == "GOOD":
                        if sent < reported:
                            reply = record(sent + 1, *records[sent])
                            sent += 1
                        else:
                            reply = "DATA.END;"
                    elif request == "ERaSe":
                        reply = "?;"
                    elif request == "YES":
                        del records[:reported]
                        sent = reported = 0
                        reply = "ERASED.;"
                    elif request == "EXIT":
                        sent = reported = 0
                        reply = None
                    else:
                        reply = None
                print("<< %r" % request, flush=True)
                if reply:
                    os.write(fd, reply.encode("ascii"))
                    print(">> %s" % reply, flush=True)


if __name__ == "__main__":
    main()
