#!/usr/bin/env python3
"""A stand-in for Microsoft SQL Server, which can't be had here.

A TDS 7.4 server on 127.0.0.1 that System.Data.SqlClient (Mono's, unchanged)
talks to as to SQL Server: PRELOGIN (no encryption), LOGIN7, SQL batches, RPC
(sp_executesql and procedures by name), the reset flag of pooled connections
and attention. The work goes to SQLite through tsql.py, which rewrites the
T-SQL the project sends. Python 3, standard library only.

    python3 stubs/SqlServer/sqlserver.py --port N --db FILE [--init db/]

A new FILE is built by running the .sql files of the --init folder in name
order (split on lines that are just GO); an existing FILE is used as it is.
"""
import argparse
import datetime
import decimal
import os
import re
import socket
import sqlite3
import struct
import sys
import threading
import traceback
import uuid

sys.dont_write_bytecode = True
sys.path.insert(0, os.path.dirname(os.path.abspath(__file__)))
import tsql  # noqa: E402

# SQL_Latin1_General_CP1_CI_AS
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])
SERVER_NAME = "MSSQLSERVER"

PT_BATCH, PT_RPC, PT_REPLY, PT_ATTENTION, PT_LOGIN7, PT_TM, PT_PRELOGIN = 1, 3, 4, 6, 16, 14, 18
DONE_MORE, DONE_ERROR, DONE_COUNT, DONE_ATTN = 0x01, 0x02, 0x10, 0x20
TOK_DONE, TOK_DONEPROC, TOK_DONEINPROC = 0xFD, 0xFE, 0xFF


# ---------------------------------------------------------------- encoding

def b_varchar(s):
    e = s.encode("utf-16-le")
    return bytes([len(e) // 2]) + e


def us_varchar(s):
    e = s.encode("utf-16-le")
    return struct.pack("<H", len(e) // 2) + e


def token(tok, body):
    return bytes([tok]) + struct.pack("<H", len(body)) + body


def envchange(typ, new, old):
    return token(0xE3, bytes([typ]) + b_varchar(new) + b_varchar(old))


def envchange_bin(typ, new, old):
    return token(0xE3, bytes([typ, len(new)]) + new + bytes([len(old)]) + old)


def done(tok, status, cmd, count):
    return struct.pack("<BHHQ", tok, status, cmd, count)


def error_token(number, message, cls=16, state=1, proc=""):
    body = struct.pack("<IBB", number, state, cls) + us_varchar(message[:4000]) + b_varchar(SERVER_NAME) + \
        b_varchar(proc[:128]) + struct.pack("<I", 1)
    return token(0xAA, body)


def dec_maxlen(p):
    return 5 if p <= 9 else 9 if p <= 19 else 13 if p <= 28 else 17


def type_info(kind, rows, ci):
    k = kind[0]
    if k == "int":
        return b"\x26\x04"
    if k == "bigint":
        return b"\x26\x08"
    if k == "smallint":
        return b"\x26\x02"
    if k == "tinyint":
        return b"\x26\x01"
    if k == "bit":
        return b"\x68\x01"
    if k == "float":
        return b"\x6D\x08"
    if k == "real":
        return b"\x6D\x04"
    if k == "money":
        return b"\x6E\x08"
    if k == "decimal":
        return bytes([0x6A, dec_maxlen(kind[1]), kind[1], kind[2]])
    if k == "datetime":
        return b"\x6F\x08"
    if k == "varbinary":
        big = any(r[ci] is not None and len(r[ci]) > 8000 for r in rows)
        return b"\xA5" + struct.pack("<H", 0xFFFF if big else 8000)
    big = any(r[ci] is not None and len(r[ci]) > 2000 and len(r[ci].encode("utf-16-le")) > 8000 for r in rows)
    return b"\xE7" + struct.pack("<H", 0xFFFF if big else 8000) + COLLATION


def plp(data):
    if data is None:
        return b"\xFF" * 8
    out = struct.pack("<Q", len(data))
    if data:
        out += struct.pack("<I", len(data)) + data
    return out + b"\x00\x00\x00\x00"


def encode_value(kind, info, v):
    k = kind[0]
    if k in ("int", "bigint", "smallint", "tinyint"):
        n = info[1]
        if v is None:
            return b"\x00"
        return bytes([n]) + int(v).to_bytes(n, "little", signed=(k != "tinyint"))
    if k == "bit":
        return b"\x00" if v is None else b"\x01" + (b"\x01" if v else b"\x00")
    if k == "float":
        return b"\x00" if v is None else b"\x08" + struct.pack("<d", v)
    if k == "real":
        return b"\x00" if v is None else b"\x04" + struct.pack("<f", v)
    if k == "money":
        if v is None:
            return b"\x00"
        n = int((v * 10000).to_integral_value())
        return b"\x08" + struct.pack("<iI", n >> 32, n & 0xFFFFFFFF)
    if k == "decimal":
        if v is None:
            return b"\x00"
        n = info[1]
        mag = int(abs(v).scaleb(kind[2]).to_integral_value())
        return bytes([n, 1 if v >= 0 else 0]) + mag.to_bytes(n - 1, "little")
    if k == "datetime":
        if v is None:
            return b"\x00"
        days = (v.date() - datetime.date(1900, 1, 1)).days
        ticks = int(round((v.hour * 3600 + v.minute * 60 + v.second + v.microsecond / 1e6) * 300))
        if ticks >= 300 * 86400:
            days, ticks = days + 1, 0
        return b"\x08" + struct.pack("<iI", days, ticks)
    big = info[1:3] == b"\xFF\xFF"
    if k == "varbinary":
        data = v
    else:
        data = None if v is None else v.encode("utf-16-le")
    if big:
        return plp(data)
    if data is None:
        return b"\xFF\xFF"
    return struct.pack("<H", len(data)) + data


def result_tokens(res):
    infos = [type_info(kind, res.rows, ci) for ci, (name, kind) in enumerate(res.columns)]
    meta = bytearray(b"\x81" + struct.pack("<H", len(res.columns)))
    for (name, kind), info in zip(res.columns, infos):
        meta += struct.pack("<IH", 0, 0x0001) + info + b_varchar(name[:128])
    out = [bytes(meta)]
    for row in res.rows:
        parts = [b"\xD1"]
        for (name, kind), info, v in zip(res.columns, infos, row):
            parts.append(encode_value(kind, info, v))
        out.append(b"".join(parts))
    return out


class Output(object):
    """Collects the tokens of one reply; in_proc makes statement DONEs DONEINPROC."""

    def __init__(self, in_proc=False):
        self.parts = []
        self.in_proc = in_proc
        self.last_done = None

    def result(self, res):
        self.parts.extend(result_tokens(res))

    def done(self, count, cmd):
        status = DONE_MORE | (DONE_COUNT if count is not None else 0)
        self.last_done = len(self.parts)
        self.parts.append(done(TOK_DONEINPROC if self.in_proc else TOK_DONE, status, cmd, count or 0))

    def error(self, number, message):
        self.parts.append(error_token(number, message))

    def finish_batch(self, failed):
        if failed:
            self.parts.append(done(TOK_DONE, DONE_ERROR, 0, 0))
        elif self.last_done is not None and self.last_done == len(self.parts) - 1:
            tok, status, cmd, count = struct.unpack("<BHHQ", self.parts[-1])
            self.parts[-1] = done(tok, status & ~DONE_MORE, cmd, count)
        else:
            self.parts.append(done(TOK_DONE, 0, 0, 0))

    def finish_proc(self, status, failed):
        self.parts.append(b"\x79" + struct.pack("<i", status))
        self.parts.append(done(TOK_DONEPROC, DONE_ERROR if failed else 0, 0, 0))

    def data(self):
        return b"".join(self.parts)


# ---------------------------------------------------------------- decoding RPC parameters

def read_b_varchar(p, i):
    n = p[i]
    return p[i + 1:i + 1 + 2 * n].decode("utf-16-le"), i + 1 + 2 * n


def read_plp(p, i):
    total = struct.unpack_from("<Q", p, i)[0]
    i += 8
    if total == 0xFFFFFFFFFFFFFFFF:
        return None, i
    chunks = []
    while True:
        n = struct.unpack_from("<I", p, i)[0]
        i += 4
        if n == 0:
            break
        chunks.append(p[i:i + n])
        i += n
    return b"".join(chunks), i


FIXED = {0x1F: 0, 0x30: 1, 0x32: 1, 0x34: 2, 0x38: 4, 0x3A: 4, 0x3B: 4, 0x3C: 8, 0x3D: 8, 0x3E: 8, 0x7A: 4, 0x7F: 8}
INT_TYPES = {0x30, 0x34, 0x38, 0x7F, 0x26}


def decode_fixed(t, raw):
    n = len(raw)
    if t in INT_TYPES:
        return int.from_bytes(raw, "little", signed=(n != 1))
    if t in (0x32, 0x68):
        return 1 if raw[0] else 0
    if t in (0x3B, 0x3E, 0x6D):
        return struct.unpack("<f" if n == 4 else "<d", raw)[0]
    if t in (0x3C, 0x7A, 0x6E):
        if n == 4:
            cents = struct.unpack("<i", raw)[0]
        else:
            hi, lo = struct.unpack("<iI", raw)
            cents = (hi << 32) | lo
        return float(decimal.Decimal(cents) / 10000)
    if t in (0x3A, 0x3D, 0x6F):
        if n == 4:
            days, mins = struct.unpack("<HH", raw)
            d = datetime.datetime(1900, 1, 1) + datetime.timedelta(days=days, minutes=mins)
        else:
            days, ticks = struct.unpack("<iI", raw)
            d = datetime.datetime(1900, 1, 1) + datetime.timedelta(days=days, milliseconds=round(ticks * 10 / 3))
        return tsql.fmt_dt(d)
    if t == 0x24:
        return str(uuid.UUID(bytes_le=bytes(raw))).upper()
    if t == 0x1F:
        return None
    raise ValueError("type 0x%02X" % t)


def read_param(p, i):
    """One RPC parameter -> (name, value, decl, next index)."""
    name, i = read_b_varchar(p, i)
    i += 1  # status flags
    t = p[i]
    i += 1
    if t in FIXED:
        n = FIXED[t]
        return name, decode_fixed(t, p[i:i + n]), None, i + n
    if t in (0x24, 0x26, 0x68, 0x6D, 0x6E, 0x6F):
        i += 1
        n = p[i]
        i += 1
        v = None if n == 0 else decode_fixed(t, p[i:i + n])
        return name, v, None, i + n
    if t in (0x6A, 0x6C):
        prec, scale = p[i + 1], p[i + 2]
        i += 3
        n = p[i]
        i += 1
        v = None
        if n:
            mag = int.from_bytes(p[i + 1:i + n], "little")
            dv = decimal.Decimal(mag).scaleb(-scale) * (1 if p[i] else -1)
            v = int(dv) if scale == 0 else float(dv)
        return name, v, "decimal(%d,%d)" % (prec, scale), i + n
    if t == 0x28:
        n = p[i]
        i += 1
        v = None
        if n:
            v = tsql.fmt_dt(datetime.date(1, 1, 1) + datetime.timedelta(days=int.from_bytes(p[i:i + 3], "little")))
        return name, v, "date", i + n
    if t in (0x29, 0x2A, 0x2B):
        scale = p[i]
        i += 1
        n = p[i]
        i += 1
        v = None
        if n:
            raw = p[i:i + n]
            tlen = n - (3 if t != 0x29 else 0) - (2 if t == 0x2B else 0)
            secs = int.from_bytes(raw[:tlen], "little") / (10 ** scale)
            if t == 0x29:
                v = str(datetime.timedelta(seconds=secs))
            else:
                days = int.from_bytes(raw[tlen:tlen + 3], "little")
                v = tsql.fmt_dt(datetime.datetime(1, 1, 1) + datetime.timedelta(days=days, seconds=secs))
        return name, v, None, i + n
    if t in (0xA7, 0xAF, 0xE7, 0xEF, 0xA5, 0xAD):
        maxlen = struct.unpack_from("<H", p, i)[0]
        i += 2
        text = t not in (0xA5, 0xAD)
        if text:
            i += 5
        if maxlen == 0xFFFF:
            data, i = read_plp(p, i)
        else:
            n = struct.unpack_from("<H", p, i)[0]
            i += 2
            data = None if n == 0xFFFF else bytes(p[i:i + n])
            i += 0 if data is None else n
        return name, decode_bytes(t, data), None, i
    if t in (0x23, 0x63, 0x22):
        i += 4
        if t != 0x22:
            i += 5
        n = struct.unpack_from("<I", p, i)[0]
        i += 4
        if n == 0xFFFFFFFF:
            return name, None, None, i
        return name, decode_bytes(t, bytes(p[i:i + n])), None, i + n
    if t == 0xF1:
        if p[i]:
            i += 1
            _, i = read_b_varchar(p, i)
            _, i = read_b_varchar(p, i)
            n = struct.unpack_from("<H", p, i)[0]
            i += 2 + 2 * n
        else:
            i += 1
        data, i = read_plp(p, i)
        return name, None if data is None else data.decode("utf-16-le"), None, i
    raise tsql.TsqlError(8016, "The stand-in does not take parameters of TDS type 0x%02X." % t)


def decode_bytes(t, data):
    if data is None:
        return None
    if t in (0xE7, 0xEF, 0x63):
        return data.decode("utf-16-le")
    if t in (0xA7, 0xAF, 0x23):
        return data.decode("cp1252")
    return data


# ---------------------------------------------------------------- connections

class Client(object):
    def __init__(self, server, sock, spid):
        self.server = server
        self.sock = sock
        self.spid = spid
        self.packet_size = 4096
        self.session = None
        self.buf = b""

    def recv_exact(self, n):
        while len(self.buf) < n:
            chunk = self.sock.recv(65536)
            if not chunk:
                raise EOFError
            self.buf += chunk
        data, self.buf = self.buf[:n], self.buf[n:]
        return data

    def read_message(self):
        payload = bytearray()
        first_type = first_status = None
        while True:
            hdr = self.recv_exact(8)
            typ, status, length = struct.unpack(">BBH", hdr[:4])
            if first_type is None:
                first_type, first_status = typ, status
            payload += self.recv_exact(length - 8)
            if status & 0x01:
                return first_type, first_status, bytes(payload)

    def send(self, typ, data):
        size = self.packet_size - 8
        pid = 1
        chunks = [data[i:i + size] for i in range(0, len(data), size)] or [b""]
        out = bytearray()
        for n, chunk in enumerate(chunks):
            last = n == len(chunks) - 1
            out += struct.pack(">BBHHBB", typ, 1 if last else 0, len(chunk) + 8, self.spid, pid % 256, 0)
            out += chunk
            pid += 1
        self.sock.sendall(bytes(out))

    def run(self):
        try:
            while True:
                typ, status, payload = self.read_message()
                if typ == PT_PRELOGIN:
                    self.send(PT_REPLY, self.prelogin())
                elif typ == PT_LOGIN7:
                    self.send(PT_REPLY, self.login(payload))
                elif typ == PT_ATTENTION:
                    self.send(PT_REPLY, done(TOK_DONE, DONE_ATTN, 0, 0))
                elif typ in (PT_BATCH, PT_RPC, PT_TM):
                    self.send(PT_REPLY, self.request(typ, status, payload))
                else:
                    raise EOFError
        except (EOFError, ConnectionError, OSError):
            pass
        except Exception:
            traceback.print_exc()
        finally:
            if self.session:
                self.session.close()
            try:
                self.sock.close()
            except OSError:
                pass

    def prelogin(self):
        opts = [(0x00, bytes([15, 0, 0x07, 0xD0, 0, 0])), (0x01, b"\x02"), (0x02, b"\x00"),
                (0x03, b""), (0x04, b"\x00")]
        head_len = 5 * len(opts) + 1
        head, body = bytearray(), bytearray()
        for tok, data in opts:
            head += struct.pack(">BHH", tok, head_len + len(body), len(data))
            body += data
        return bytes(head) + b"\xFF" + bytes(body)

    def login(self, p):
        tds_version, packet_size = struct.unpack_from("<II", p, 4)

        def field(k):
            off, ln = struct.unpack_from("<HH", p, 36 + 4 * k)
            return p[off:off + 2 * ln].decode("utf-16-le")
        database = field(8) or "master"
        self.packet_size = max(512, min(packet_size or 4096, 32767))
        self.session = tsql.Session(self.server.db, self.server.schema, self.spid)
        ack = bytes([1]) + struct.pack(">I", tds_version) + b_varchar("Microsoft SQL Server") + bytes([15, 0, 7, 0xD0])
        parts = [envchange(1, database, "master"), envchange_bin(7, COLLATION, b""),
                 envchange(2, "us_english", ""), token(0xAD, ack),
                 envchange(4, str(self.packet_size), "4096"), done(TOK_DONE, 0, 0, 0)]
        return b"".join(parts)

    def request(self, typ, status, payload):
        s = self.session
        if s is None:
            raise EOFError
        pre = b""
        if status & 0x18:
            s.reset()
            pre = envchange_bin(18, b"", b"")
        head = struct.unpack_from("<I", payload, 0)[0] if len(payload) >= 4 else 0
        body = payload[head:]
        if typ == PT_TM:
            out = Output()
            out.error(50000, "Transaction manager requests are not supported by the SQL Server stand-in.")
            out.finish_batch(True)
            return pre + out.data()
        if typ == PT_BATCH:
            out = Output()
            try:
                s.run_batch(body.decode("utf-16-le"), out)
                out.finish_batch(False)
            except tsql.TsqlError as e:
                s.abort()
                out.error(e.number, e.message)
                out.finish_batch(True)
            except Exception as e:
                s.abort()
                traceback.print_exc()
                out.error(50000, "SQL Server stand-in: %s" % e)
                out.finish_batch(True)
            return pre + out.data()
        return pre + self.rpc(body)

    def rpc(self, p):
        s = self.session
        out = Output(in_proc=True)
        name = ""
        try:
            n = struct.unpack_from("<H", p, 0)[0]
            i = 2
            if n == 0xFFFF:
                proc_id = struct.unpack_from("<H", p, i)[0]
                i += 2
                name = {10: "sp_executesql"}.get(proc_id, "")
                if not name:
                    raise tsql.TsqlError(2812, "The stand-in does not run system procedure id %d." % proc_id)
            else:
                name = p[i:i + 2 * n].decode("utf-16-le")
                i += 2 * n
            i += 2  # option flags
            args, types = [], {}
            while i < len(p) and p[i] not in (0x80, 0xFF, 0xFE):
                pname, value, decl, i = read_param(p, i)
                args.append((pname or None, value))
                if pname and decl:
                    types[pname.lstrip("@").lower()] = decl
            pname = name.split(".")[-1].strip("[]")
            if pname.lower() == "sp_executesql":
                s.sp_executesql(args, out, types)
                status = 0
            else:
                status = s.call_proc(pname, [(a, v, None) for a, v in args], out)[0]
            out.finish_proc(status, False)
        except tsql.TsqlError as e:
            s.abort()
            out.error(e.number, e.message)
            out.finish_proc(0, True)
        except Exception as e:
            s.abort()
            traceback.print_exc()
            out.error(50000, "SQL Server stand-in: %s" % e)
            out.finish_proc(0, True)
        return out.data()


class Server(object):
    def __init__(self, db, port):
        self.db = db
        self.port = port
        self.schema = tsql.Schema()
        self.next_spid = 51
        self.lock = threading.Lock()

    def serve(self):
        sock = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
        sock.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        sock.bind(("127.0.0.1", self.port))
        sock.listen(64)
        print("SQL Server stand-in listening on 127.0.0.1:%d, database %s" % (self.port, self.db), flush=True)
        while True:
            conn, _ = sock.accept()
            conn.setsockopt(socket.IPPROTO_TCP, socket.TCP_NODELAY, 1)
            with self.lock:
                spid = self.next_spid
                self.next_spid = 51 + (self.next_spid - 50) % 30000
            threading.Thread(target=Client(self, conn, spid).run, daemon=True).start()


class Discard(object):
    def result(self, res):
        pass

    def done(self, count, cmd):
        pass


def build(db, folder):
    """Creates db by running the .sql files of folder in name order."""
    os.makedirs(os.path.dirname(os.path.abspath(db)), exist_ok=True)
    tmp = db + ".building"
    for f in (tmp, tmp + "-wal", tmp + "-shm"):
        if os.path.exists(f):
            os.remove(f)
    session = tsql.Session(tmp, tsql.Schema())
    session.conn.execute("PRAGMA journal_mode = WAL")
    for fname in sorted(f for f in os.listdir(folder) if f.lower().endswith(".sql")):
        with open(os.path.join(folder, fname), encoding="utf-8-sig") as f:
            script = re.sub(r"\$\((\w+)\)", lambda m: os.environ.get(m.group(1), m.group(0)), f.read())
        for n, batch in enumerate(tsql.split_go(script)):
            try:
                session.run_batch(batch, Discard())
            except tsql.TsqlError as e:
                session.close()
                os.remove(tmp)
                raise SystemExit("%s, batch %d: Msg %d: %s" % (fname, n + 1, e.number, e.message))
    session.close()
    os.replace(tmp, db)


def main():
    ap = argparse.ArgumentParser(description="SQL Server stand-in (TDS over SQLite)")
    ap.add_argument("--port", type=int, default=1433)
    ap.add_argument("--db", required=True)
    ap.add_argument("--init")
    a = ap.parse_args()
    if not os.path.exists(a.db):
        if a.init:
            build(a.db, a.init)
        else:
            os.makedirs(os.path.dirname(os.path.abspath(a.db)), exist_ok=True)
            sqlite3.connect(a.db).close()
    conn = sqlite3.connect(a.db)
    conn.execute("PRAGMA journal_mode = WAL")
    conn.close()
    try:
        Server(a.db, a.port).serve()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    main()
