# Stand-in for the fuel-station console server (TCP) that the terminal connects to (protocol.md "Console server").
# Start: python3 stubs/console_server.py [--port 4000]   (listens on 127.0.0.1; point txtIP/TxtPort at it)
# Prints each message from the terminal, answers "ping ..." with the same text, and sends each line typed
# on stdin to the terminal followed by "|", e.g. <prices><tank1>1.459</tank1></prices>
import argparse
import socket
import sys
import threading

conn = None  # the terminal connected now
lock = threading.Lock()  # stdin and ping answers both send


def send(text):
    if conn is None:
        print("(no terminal connected)", flush=True)
        return
    with lock:
        conn.sendall((text + "|").encode("utf-8"))
        print(">> " + text + "|", flush=True)


def received(msg, ended):
    print("<< " + msg + ("|" if ended else "  (no |)"), flush=True)
    if msg.startswith("ping "):
        send(msg)


def serve(c):
    # A message ends with "|"; with CheckPointCheck there is none, so what waits half a second unended is printed too.
    c.settimeout(0.5)
    rest = ""
    while True:
        try:
            data = c.recv(4096)
        except socket.timeout:
            if rest:
                received(rest, False)
                rest = ""
            continue
        if not data:
            break
        rest += data.decode("utf-8", "replace")
        *msgs, rest = rest.split("|")
        for m in msgs:
            received(m, True)
    if rest:
        received(rest, False)


def accept(server):
    global conn
    while True:
        c, addr = server.accept()
        print("terminal connected from %s:%d" % addr, flush=True)
        conn = c
        try:
            serve(c)
        except OSError as e:
            print("connection error: %s" % e, flush=True)
        conn = None
        c.close()
        print("terminal disconnected", flush=True)


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, default=4000)
    port = p.parse_args().port
    server = socket.socket()
    server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    server.bind(("127.0.0.1", port))
    server.listen(1)
    print("console server on 127.0.0.1:%d" % port, flush=True)
    threading.Thread(target=accept, args=(server,), daemon=True).start()
    try:
        for line in sys.stdin:
            if line.strip():
                try:
                    send(line.rstrip("\r\n"))
                except OSError as e:
                    print("send failed: %s" % e, flush=True)
        threading.Event().wait()  # stdin closed: keep serving until stopped
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    main()
