#!/usr/bin/python3
"""A stand-in for MongoDB, which can't be had here (Debian doesn't ship it).

A server on 127.0.0.1 speaking the wire protocol that MongoDB.Driver 2.30 uses:
the handshake (legacy OP_QUERY isMaster and OP_MSG hello), then OP_MSG commands
find / getMore / killCursors (filter, projection, sort, skip, limit, batchSize),
insert, update (operators such as $set, replacements, upsert, multi) and delete
(limit 0 or 1), which are also what the driver's BulkWrite sends. BSON goes
through pymongo's `bson`, matching and updates through `mongomock`
(Debian: python3-pymongo, python3-mongomock); run it with /usr/bin/python3.
Each collection is kept as DIR/<database>/<collection>.bson and loaded at start.

    /usr/bin/python3 stubs/MongoDB/mongodb.py --port N --dir DIR
"""
import argparse
import itertools
import os
import socketserver
import struct
import threading
import time

import bson
import mongomock
from bson import Int64
from bson.codec_options import CodecOptions

OP_REPLY, OP_QUERY, OP_MSG = 1, 2004, 2013
CODEC = CodecOptions(tz_aware=False)
client = mongomock.MongoClient()
lock = threading.Lock()
cursors = {}
ids = itertools.count(1)
DATA = "."


def load(folder):
    for dbname in os.listdir(folder):
        for name in os.listdir(os.path.join(folder, dbname)):
            if name.endswith(".bson"):
                with open(os.path.join(folder, dbname, name), "rb") as f:
                    docs = bson.decode_all(f.read(), CODEC)
                if docs:
                    client[dbname][name[:-5]].insert_many(docs)


def save(dbname, coll):
    os.makedirs(os.path.join(DATA, dbname), exist_ok=True)
    path = os.path.join(DATA, dbname, coll + ".bson")
    with open(path + ".tmp", "wb") as f:
        for doc in client[dbname][coll].find():
            f.write(bson.encode(doc))
    os.replace(path + ".tmp", path)


def hello():
    return {"ismaster": True, "isWritablePrimary": True, "helloOk": True, "maxBsonObjectSize": 16777216,
            "maxMessageSizeBytes": 48000000, "maxWriteBatchSize": 100000, "localTime": bson.datetime.datetime.utcnow(),
            "logicalSessionTimeoutMinutes": 30, "connectionId": next(ids), "minWireVersion": 0, "maxWireVersion": 17,
            "readOnly": False, "ok": 1.0}


def batch(cid, ns, docs, size, first):
    more = docs[size:] if size else []
    if more:
        cursors[cid] = (ns, more)
    key = "firstBatch" if first else "nextBatch"
    return {"cursor": {key: docs[:size] if size else docs, "id": Int64(cid if more else 0), "ns": ns}, "ok": 1.0}


def find(db, cmd):
    coll = db[cmd["find"]]
    cur = coll.find(cmd.get("filter") or {}, cmd.get("projection") or None)
    if cmd.get("sort"):
        cur = cur.sort(list(cmd["sort"].items()))
    if cmd.get("skip"):
        cur = cur.skip(int(cmd["skip"]))
    limit = int(cmd.get("limit") or 0)
    if limit:
        cur = cur.limit(abs(limit))
    docs = list(cur)
    size = int(cmd.get("batchSize") or 0)
    if cmd.get("singleBatch") or limit < 0:
        size = 0
    return batch(next(ids), db.name + "." + coll.name, docs, size, True)


def get_more(db, cmd):
    cid = int(cmd["getMore"])
    ns, docs = cursors.pop(cid, (db.name + "." + cmd["collection"], []))
    return batch(cid, ns, docs, int(cmd.get("batchSize") or 0), False)


def insert(db, cmd):
    coll = db[cmd["insert"]]
    for doc in cmd["documents"]:
        coll.insert_one(doc)
    return {"n": len(cmd["documents"]), "ok": 1.0}


def update(db, cmd):
    coll = db[cmd["update"]]
    n = modified = 0
    upserted = []
    for i, u in enumerate(cmd["updates"]):
        doc, upsert = u["u"], bool(u.get("upsert"))
        if isinstance(doc, dict) and doc and not next(iter(doc)).startswith("$"):
            res = coll.replace_one(u["q"], doc, upsert=upsert)
        elif u.get("multi"):
            res = coll.update_many(u["q"], doc, upsert=upsert)
        else:
            res = coll.update_one(u["q"], doc, upsert=upsert)
        n += res.matched_count
        modified += res.modified_count
        if res.upserted_id is not None:
            n += 1
            upserted.append({"index": i, "_id": res.upserted_id})
    reply = {"n": n, "nModified": modified, "ok": 1.0}
    if upserted:
        reply["upserted"] = upserted
    return reply


def delete(db, cmd):
    coll = db[cmd["delete"]]
    n = 0
    for d in cmd["deletes"]:
        res = coll.delete_one(d["q"]) if int(d.get("limit") or 0) == 1 else coll.delete_many(d["q"])
        n += res.deleted_count
    return {"n": n, "ok": 1.0}


def kill_cursors(db, cmd):
    for cid in cmd.get("cursors", []):
        cursors.pop(int(cid), None)
    return {"cursorsKilled": cmd.get("cursors", []), "ok": 1.0}


COMMANDS = {"find": find, "getmore": get_more, "insert": insert, "update": update, "delete": delete,
            "killcursors": kill_cursors}
WRITES = ("insert", "update", "delete")


def run(cmd):
    name = next(iter(cmd)).lower()
    if name in ("hello", "ismaster"):
        return hello()
    if name not in COMMANDS:
        return {"ok": 1.0}  # ping, endSessions, buildInfo and the like: nothing to do here
    db = client[cmd.get("$db", "test")]
    try:
        with lock:
            reply = COMMANDS[name](db, cmd)
            if name in WRITES:
                save(db.name, cmd[next(iter(cmd))])
        return reply
    except Exception as ex:  # the command's error, as the server reports one
        return {"ok": 0.0, "errmsg": str(ex), "code": 2, "codeName": "BadValue"}


def cstring(data, pos):
    end = data.index(b"\0", pos)
    return data[pos:end].decode(), end + 1


class Handler(socketserver.BaseRequestHandler):
    def recv(self, n):
        buf = b""
        while len(buf) < n:
            part = self.request.recv(n - len(buf))
            if not part:
                raise EOFError
            buf += part
        return buf

    def handle(self):
        try:
            while True:
                length, req_id, _, op = struct.unpack("<iiii", self.recv(16))
                body = self.recv(length - 16)
                if op == OP_QUERY:
                    _, pos = cstring(body, 4)
                    size = struct.unpack_from("<i", body, pos + 8)[0]
                    reply = run(bson.decode(body[pos + 8:pos + 8 + size], CODEC))
                    out = struct.pack("<iqii", 0, 0, 0, 1) + bson.encode(reply)
                    self.request.sendall(struct.pack("<iiii", 16 + len(out), next(ids), req_id, OP_REPLY) + out)
                elif op == OP_MSG:
                    flags = struct.unpack_from("<I", body)[0]
                    end = len(body) - (4 if flags & 1 else 0)
                    pos, cmd = 4, None
                    while pos < end:
                        kind = body[pos]
                        size = struct.unpack_from("<i", body, pos + 1)[0]
                        if kind == 0:
                            cmd = bson.decode(body[pos + 1:pos + 1 + size], CODEC)
                        else:
                            ident, p = cstring(body, pos + 5)
                            docs = bson.decode_all(body[p:pos + 1 + size], CODEC)
                            cmd.setdefault(ident, []).extend(docs)
                        pos += 1 + size
                    reply = run(cmd)
                    if flags & 2:  # moreToCome: no answer wanted
                        continue
                    out = struct.pack("<IB", 0, 0) + bson.encode(reply)
                    self.request.sendall(struct.pack("<iiii", 16 + len(out), next(ids), req_id, OP_MSG) + out)
                else:
                    return
        except (EOFError, ConnectionError):
            pass


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    global DATA
    ap = argparse.ArgumentParser()
    ap.add_argument("--port", type=int, default=27017)
    ap.add_argument("--host", default="127.0.0.1")
    ap.add_argument("--dir", default="mongo")
    args = ap.parse_args()
    DATA = os.path.abspath(args.dir)
    os.makedirs(DATA, exist_ok=True)
    load(DATA)
    with Server((args.host, args.port), Handler) as server:
        server.serve_forever()


if __name__ == "__main__":
    time.tzset()
    main()
