"""Stand-in for the outside HTTPS APIs the back end calls: Twilio Verify v2 (TOTP factors and
challenges, for WcfLogin's OTP modes TWILIO and RESET) and Google geocoding (XML, for GeoServices).
An HTTP proxy on 127.0.0.1: it accepts CONNECT to those two hosts on 443 only, ends TLS with the
certificate stubs/start makes (signed by its own CA, which Mono is told to trust) and serves the
calls itself. Factors are kept in --state; places come from places.tsv beside this file.
Python 3 standard library only."""
import argparse, base64, hashlib, hmac, json, os, re, secrets, ssl, struct, threading, time
from datetime import datetime, timezone
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, unquote, urlsplit
from xml.sax.saxutils import escape

TWILIO, GOOGLE = "verify.twilio.com", "maps.googleapis.com"
lock = threading.Lock()


def now():
    return datetime.now(timezone.utc).strftime("%Y-%m-%dT%H:%M:%SZ")


def sid(prefix):
    return prefix + secrets.token_hex(16)


def totp(secret, step):
    """RFC 6238: HMAC-SHA1 of the 30-second step, dynamic truncation, 6 digits."""
    key = base64.b32decode(secret + "=" * (-len(secret) % 8))
    mac = hmac.new(key, struct.pack(">Q", step), hashlib.sha1).digest()
    o = mac[-1] & 15
    return "%06d" % ((struct.unpack(">I", mac[o:o + 4])[0] & 0x7FFFFFFF) % 1000000)


def code_ok(factor, code):
    step = int(time.time()) // 30
    return any(code == totp(factor["secret"], step + d) for d in (-1, 0, 1))


class Proxy(BaseHTTPRequestHandler):
    """The proxy: CONNECT to a served host becomes a TLS tunnel answered by Api; anything else is refused."""

    def do_CONNECT(self):
        host, _, port = self.path.rpartition(":")
        if host not in (TWILIO, GOOGLE) or port != "443":
            self.send_error(403, "host not served by this proxy")
            return
        self.send_response(200, "Connection established")
        self.end_headers()
        self.wfile.flush()
        tls = self.server.tls.wrap_socket(self.connection, server_side=True)
        Api(tls, self.client_address, self.server)
        self.close_connection = True

    def refuse(self):
        self.send_error(403, "only CONNECT to %s or %s:443" % (TWILIO, GOOGLE))

    do_GET = do_POST = do_PUT = do_DELETE = do_HEAD = refuse

    def log_message(self, fmt, *args):
        pass


class Api(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def reply(self, status, body, ctype):
        data = body.encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_GET(self):
        self.route("GET")

    def do_POST(self):
        self.route("POST")

    def route(self, method):
        url = urlsplit(self.path)
        n = int(self.headers.get("Content-Length") or 0)
        form = {k: v[0] for k, v in parse_qs(self.rfile.read(n).decode("utf-8")).items()}
        host = (self.headers.get("Host") or "").split(":")[0]
        if host == GOOGLE and method == "GET" and url.path == "/maps/api/geocode/xml":
            self.geocode({k: v[0] for k, v in parse_qs(url.query).items()})
        elif host == TWILIO and method == "POST":
            self.verify([unquote(p) for p in url.path.split("/")[1:]], form)
        else:
            self.error(404, 20404, "The requested resource %s was not found" % url.path)

    # --- Google geocoding (XML) ---
    def geocode(self, q):
        if not q.get("key"):
            return self.geo_reply("REQUEST_DENIED", None)
        wanted = norm(q.get("address", ""))
        place = next((p for p in self.server.places if wanted in (norm(p[0]), norm(p[1]))), None) if wanted else None
        self.geo_reply("OK" if place else "ZERO_RESULTS", place)

    def geo_reply(self, status, place):
        xml = '<?xml version="1.0" encoding="UTF-8"?>\n<GeocodeResponse>\n <status>%s</status>\n' % status
        if status == "REQUEST_DENIED":
            xml += " <error_message>You must use an API key to authenticate each request.</error_message>\n"
        if place:
            xml += (" <result>\n  <type>street_address</type>\n  <formatted_address>%s</formatted_address>\n"
                    "  <geometry>\n   <location>\n    <lat>%s</lat>\n    <lng>%s</lng>\n   </location>\n"
                    "   <location_type>ROOFTOP</location_type>\n  </geometry>\n </result>\n") % (escape(place[1]), place[2], place[3])
        self.reply(200, xml + "</GeocodeResponse>\n", "application/xml; charset=UTF-8")

    # --- Twilio Verify v2 ---
    def error(self, status, code, message):
        self.reply(status, json.dumps({"code": code, "message": message, "more_info": "https://www.twilio.com/docs/errors/%d" % code,
                                       "status": status}), "application/json")

    def verify(self, parts, form):
        auth = self.headers.get("Authorization") or ""
        account = base64.b64decode(auth[6:]).decode("utf-8", "replace").split(":")[0] if auth.startswith("Basic ") else ""
        if not account:
            return self.error(401, 20003, "Authenticate")
        if len(parts) < 6 or parts[:2] != ["v2", "Services"] or parts[3] != "Entities":
            return self.error(404, 20404, "The requested resource /%s was not found" % "/".join(parts))
        service, identity, rest = parts[2], parts[4], parts[5:]
        with lock:
            factors = self.server.factors
            if rest == ["Factors"]:
                if form.get("FactorType") != "totp" or not form.get("FriendlyName"):
                    return self.error(400, 60001, "Invalid parameter: FactorType and FriendlyName are required")
                f = {"sid": sid("YF"), "account": account, "service": service, "identity": identity, "name": form["FriendlyName"],
                     "secret": base64.b32encode(secrets.token_bytes(20)).decode(), "status": "unverified", "created": now()}
                f["updated"] = f["created"]
                factors[f["sid"]] = f
                self.server.save()
                return self.reply(201, json.dumps(factor_json(f, True)), "application/json")
            if rest == ["Challenges"] and not form.get("FactorSid"):
                return self.error(400, 20001, "Missing required parameter FactorSid in the post body")
            key = form.get("FactorSid") if rest == ["Challenges"] else rest[1] if len(rest) == 2 and rest[0] == "Factors" else None
            f = factors.get(key or "")
            if f is None or (f["service"], f["identity"]) != (service, identity):
                return self.error(404, 20404, "The requested resource /Services/%s/Entities/%s/Factors/%s was not found" % (service, identity, key))
            ok = code_ok(f, form.get("AuthPayload", ""))
            if rest == ["Challenges"]:
                csid = sid("YC")
                c = {"sid": csid, "account_sid": f["account"], "service_sid": service, "entity_sid": entity_sid(f), "identity": identity,
                     "factor_sid": f["sid"], "date_created": now(), "date_updated": now(), "date_responded": now() if ok else None,
                     "expiration_date": datetime.fromtimestamp(time.time() + 600, timezone.utc).strftime("%Y-%m-%dT%H:%M:%SZ"),
                     "status": "approved" if ok else "pending", "responded_reason": "none", "details": None, "hidden_details": None,
                     "metadata": None, "factor_type": "totp",
                     "url": "https://%s/v2/Services/%s/Entities/%s/Challenges/%s" % (TWILIO, service, identity, csid)}
                return self.reply(201, json.dumps(c), "application/json")
            if ok and f["status"] == "unverified":
                f["status"], f["updated"] = "verified", now()
                self.server.save()
            return self.reply(200, json.dumps(factor_json(f, False)), "application/json")


def entity_sid(f):
    return "YE" + hashlib.md5((f["service"] + "/" + f["identity"]).encode()).hexdigest()


def factor_json(f, new):
    j = {"sid": f["sid"], "account_sid": f["account"], "service_sid": f["service"], "entity_sid": entity_sid(f), "identity": f["identity"],
         "date_created": f["created"], "date_updated": f["updated"], "friendly_name": f["name"], "status": f["status"],
         "factor_type": "totp", "config": {"alg": "sha1", "skew": 1, "code_length": 6, "time_step": 30}, "metadata": None,
         "url": "https://%s/v2/Services/%s/Entities/%s/Factors/%s" % (TWILIO, f["service"], f["identity"], f["sid"])}
    if new:
        j["binding"] = {"secret": f["secret"], "uri": "otpauth://totp/CRM:%s?secret=%s&issuer=CRM&algorithm=SHA1&digits=6&period=30"
                        % (f["name"], f["secret"])}
        j["options"] = None
    return j


def norm(text):
    return " ".join(re.sub(r"[^0-9a-z]+", " ", text.lower()).split())


def main():
    ap = argparse.ArgumentParser()
    ap.add_argument("--port", type=int, required=True)
    ap.add_argument("--cert", required=True)
    ap.add_argument("--key", required=True)
    ap.add_argument("--state", required=True)
    a = ap.parse_args()
    server = ThreadingHTTPServer(("127.0.0.1", a.port), Proxy)
    server.daemon_threads = True
    server.tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    server.tls.load_cert_chain(a.cert, a.key)
    with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), "places.tsv"), encoding="utf-8") as f:
        server.places = [line.rstrip("\n").split("\t") for line in f if line.strip() and not line.startswith("#")]
    server.factors = json.load(open(a.state)) if os.path.exists(a.state) else {}

    def save():
        with open(a.state, "w") as out:
            json.dump(server.factors, out)
    server.save = save
    server.serve_forever()


if __name__ == "__main__":
    main()
