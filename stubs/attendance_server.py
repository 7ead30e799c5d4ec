# Stand-in for the staff attendance web application (protocol.md "Attendance web application").
# Start: python3 stubs/attendance_server.py --port 8080 --token TOKEN --employees employees.json [--store FILE]
# Serves POST /reader on 127.0.0.1 (AppHost http://127.0.0.1:8080). employees.json is a JSON array of
# {"em_code","em_rfid","first_name","last_name"}; --store gets one JSON line per add_attendance/live_working.
import argparse
import json
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

args = None
received = []  # every add_attendance and live_working request, as its fields


def parse(body):
    # The terminal does not url-encode its values, so split on "&" and on the first "=" only.
    fields = {}
    for pair in body.split("&"):
        if pair:
            name, _, value = pair.partition("=")
            fields[name] = value
    return fields


def answer(fields):
    if fields.get("token") != args.token:
        return "Incorrect Credentials"
    instruction = fields.get("instruction")
    if instruction == "getuserslist":
        with open(args.employees, encoding="utf-8") as f:
            return json.dumps(json.load(f))
    if instruction in ("add_attendance", "live_working"):
        received.append(fields)
        print("stored: " + json.dumps(fields), flush=True)
        if args.store:
            with open(args.store, "a", encoding="utf-8") as f:
                f.write(json.dumps(fields) + "\n")
    return "OK"


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        if self.path != "/reader":
            self.send_error(404)
            return
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8")
        fields = parse(body)
        print("POST /reader instruction=%s" % fields.get("instruction"), flush=True)
        reply = answer(fields).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.send_header("Content-Length", str(len(reply)))
        self.end_headers()
        self.wfile.write(reply)

    def log_message(self, *_):
        pass  # requests are printed above


def main():
    global args
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, default=8080)
    p.add_argument("--token", required=True)
    p.add_argument("--employees", required=True)
    p.add_argument("--store")
    args = p.parse_args()
    print("attendance server on http://127.0.0.1:%d/reader" % args.port, flush=True)
    ThreadingHTTPServer(("127.0.0.1", args.port), Handler).serve_forever()


if __name__ == "__main__":
    main()
