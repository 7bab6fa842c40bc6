#!/usr/bin/env python3
"""Stand-in for SQL Server, for running and testing the Krak Uploader without one.

It speaks the part of TDS 7.4 that the programs' SqlClient uses (prelogin without encryption,
login with a user id and password, SQL batches and sp_executesql calls) and runs each statement
on SQLite in DBFILE, which gets the tables of db/Krak.sql when it is new. T-SQL's
convert(type, expr) becomes CAST(expr AS type); nothing else is translated.

Usage: python3 stubs/tds_server.py PORT USER PASSWORD DBFILE   (listens on 127.0.0.1)
"""
import os
import re
import socketserver
import sqlite3
import struct
import sys

SCHEMA = os.path.join(os.path.dirname(os.path.abspath(__file__)), "..", "db", "Krak.sql")
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # SQL_Latin1_General_CP1_CI_AS

# Values read from a table column come tagged with the column's declared type.
for _name, _convert in (("int", int), ("bigint", int), ("float", float),
                        ("bit", lambda b: int(b) != 0), ("nvarchar", lambda b: b.decode())):
    sqlite3.register_converter(_name, lambda b, n=_name, c=_convert: (n, c(b)))


def b_varchar(text):
    return bytes([len(text)]) + text.encode("utf-16-le")


def token(kind, body):
    return struct.pack("<BH", kind, len(body)) + body


def done(kind, status, count=0, command=0):
    return struct.pack("<BHHQ", kind, status, command, count)


def error(number, message, severity=16):
    text = message[:2000]
    return token(0xAA, struct.pack("<iBBH", number, 1, severity, len(text)) + text.encode("utf-16-le")
                 + b_varchar("") + b_varchar("") + struct.pack("<i", 0))


class Params(dict):
    """sp_executesql parameters; T-SQL names are not case-sensitive."""

    def __missing__(self, name):
        return dict.__getitem__(self, name.lower())


def read_value(data, pos):
    """Reads one RPC parameter's TYPE_INFO and value; returns (value, next position)."""
    kind = data[pos]
    pos += 1
    if kind in (0xE7, 0xEF, 0xA7, 0xAF):  # n/var/char
        maxlen = struct.unpack_from("<H", data, pos)[0]
        pos += 7
        encoding = "utf-16-le" if kind in (0xE7, 0xEF) else "latin-1"
        if maxlen == 0xFFFF:  # (max): chunks behind a total length
            total = struct.unpack_from("<Q", data, pos)[0]
            pos += 8
            if total == 0xFFFFFFFFFFFFFFFF:
                return None, pos
            raw = b""
            while True:
                size = struct.unpack_from("<I", data, pos)[0]
                pos += 4
                if size == 0:
                    return raw.decode(encoding), pos
                raw += data[pos:pos + size]
                pos += size
        size = struct.unpack_from("<H", data, pos)[0]
        pos += 2
        if size == 0xFFFF:
            return None, pos
        return data[pos:pos + size].decode(encoding), pos + size
    if kind in (0x26, 0x6D, 0x68):  # INTN, FLTN, BITN
        size = data[pos + 1]
        raw = data[pos + 2:pos + 2 + size]
        pos += 2 + size
        if size == 0:
            return None, pos
        if kind == 0x26:
            return int.from_bytes(raw, "little", signed=True), pos
        if kind == 0x6D:
            return struct.unpack("<d" if size == 8 else "<f", raw)[0], pos
        return int(raw[0] != 0), pos
    raise ValueError("parameter type 0x%02X is not supported" % kind)


def parse_rpc(data):
    """sp_executesql: statement, declarations, then the named parameters."""
    pos = struct.unpack_from("<I", data, 0)[0]  # past ALL_HEADERS
    if struct.unpack_from("<H", data, pos)[0] != 0xFFFF or struct.unpack_from("<H", data, pos + 2)[0] != 10:
        raise ValueError("only sp_executesql is supported")
    pos += 6
    values = []
    while pos < len(data) and data[pos] not in (0x80, 0xFF):
        size = data[pos]
        name = data[pos + 1:pos + 1 + 2 * size].decode("utf-16-le")
        value, pos = read_value(data, pos + 2 + 2 * size)
        values.append((name, value))
    params = Params((name.lstrip("@").lower(), value) for name, value in values[2:])
    return values[0][1], params


TYPES = {  # declared type: TYPE_INFO, struct format of a value
    "int": (b"\x26\x04", "<i"), "bigint": (b"\x26\x08", "<q"), "float": (b"\x6D\x08", "<d"),
    "bit": (b"\x68\x01", "<B"), "nvarchar": (b"\xE7\x40\x1F" + COLLATION, None)}


def column_type(values):
    for value in values:
        if isinstance(value, tuple):
            return value[0]
        if value is not None:
            return {int: "bigint", float: "float"}.get(type(value), "nvarchar")
    return "nvarchar"


def encode(kind, value):
    if isinstance(value, tuple):
        value = value[1]
    fmt = TYPES[kind][1]
    if fmt is None:
        if value is None:
            return b"\xFF\xFF"
        raw = str(value).encode("utf-16-le")
        return struct.pack("<H", len(raw)) + raw
    if value is None:
        return b"\x00"
    value = float(value) if kind == "float" else int(value)
    return bytes([struct.calcsize(fmt)]) + struct.pack(fmt, value)


def results(cursor):
    """COLMETADATA and ROW tokens of a SELECT, the row count and the command's code."""
    if cursor.description is None:
        return b"", max(cursor.rowcount, 0), 0
    rows = cursor.fetchall()
    names = [d[0] if re.fullmatch(r"\w+", d[0]) else "" for d in cursor.description]
    kinds = [column_type(row[i] for row in rows) for i in range(len(names))]
    out = b"\x81" + struct.pack("<H", len(names))
    for name, kind in zip(names, kinds):
        out += struct.pack("<IH", 0, 0x0001) + TYPES[kind][0] + b_varchar(name)
    for row in rows:
        out += b"\xD1" + b"".join(encode(kind, value) for kind, value in zip(kinds, row))
    return out, len(rows), 0xC1


def translate(sql):
    return re.sub(r"convert\s*\(\s*(\w+(?:\s*\(\s*\d+\s*\))?)\s*,\s*([^(),]+?)\s*\)", r"CAST(\2 AS \1)", sql,
                  flags=re.IGNORECASE)


class Handler(socketserver.BaseRequestHandler):
    packet_size = 4096
    packet_id = 0

    def receive(self):
        """One whole message: (type, data), or None when the client has gone."""
        data = b""
        while True:
            header = self.exactly(8)
            if header is None:
                return None
            kind, status, length = struct.unpack(">BBH", header[:4])
            body = self.exactly(length - 8)
            if body is None:
                return None
            data += body
            if status & 0x01:
                return kind, data

    def exactly(self, size):
        data = b""
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                return None
            data += chunk
        return data

    def send(self, payload, kind=0x04):
        step = self.packet_size - 8
        chunks = [payload[i:i + step] for i in range(0, len(payload), step)] or [b""]
        for i, chunk in enumerate(chunks):
            self.packet_id = (self.packet_id + 1) % 256
            last = 0x01 if i == len(chunks) - 1 else 0x00
            self.request.sendall(struct.pack(">BBHHBB", kind, last, len(chunk) + 8, 0, self.packet_id, 0) + chunk)

    def handle(self):
        connection = None
        while True:
            message = self.receive()
            if message is None:
                break
            kind, data = message
            if kind == 0x12:
                self.prelogin()
            elif kind == 0x10:
                connection = self.login(data)
                if connection is None:
                    break
            elif kind in (0x01, 0x03) and connection is not None:
                self.execute(connection, kind, data)
            elif kind == 0x06:
                self.send(done(0xFD, 0x0020))
        if connection is not None:
            connection.close()

    def prelogin(self):
        options = [(0, bytes([15, 0, 0x07, 0xD0, 0, 0])), (1, b"\x02"), (2, b"\x00"), (3, b""), (4, b"\x00")]
        offset = 5 * len(options) + 1
        head, body = b"", b""
        for option, value in options:
            head += struct.pack(">BHH", option, offset + len(body), len(value))
            body += value
        self.send(head + b"\xFF" + body)

    def login(self, data):
        def field(index):
            offset, length = struct.unpack_from("<HH", data, 36 + 4 * index)
            return data[offset:offset + 2 * length]

        self.packet_size = struct.unpack_from("<I", data, 8)[0] or 4096
        user = field(1).decode("utf-16-le")
        password = bytes((((b ^ 0xA5) << 4) & 0xF0) | ((b ^ 0xA5) >> 4) for b in field(2)).decode("utf-16-le")
        database = field(8).decode("utf-16-le")
        if (user, password) != (self.server.user, self.server.password):
            self.send(error(18456, "Login failed for user '%s'." % user, 14) + done(0xFD, 0x0002))
            return None
        connection = sqlite3.connect(self.server.dbfile, timeout=30, isolation_level=None,
                                     detect_types=sqlite3.PARSE_DECLTYPES)
        self.send(token(0xE3, b"\x01" + b_varchar(database) + b_varchar("master"))
                  + token(0xE3, b"\x07\x05" + COLLATION + b"\x00")
                  + token(0xAD, b"\x01\x74\x00\x00\x04" + b_varchar("tds_server") + b"\x01\x00\x00\x00")
                  + done(0xFD, 0))
        return connection

    def execute(self, connection, kind, data):
        try:
            if kind == 0x01:
                sql, params = data[struct.unpack_from("<I", data, 0)[0]:].decode("utf-16-le"), {}
            else:
                sql, params = parse_rpc(data)
            tokens, count, command = results(connection.execute(translate(sql), params))
        except (sqlite3.Error, ValueError, struct.error) as problem:
            self.send(error(50000, str(problem)) + done(0xFD if kind == 0x01 else 0xFE, 0x0002))
            return
        if kind == 0x01:
            self.send(tokens + done(0xFD, 0x0010, count, command))
        else:
            self.send(tokens + done(0xFF, 0x0010, count, command) + done(0xFE, 0))


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    port, user, password, dbfile = sys.argv[1:5]
    if not os.path.exists(dbfile):
        with sqlite3.connect(dbfile) as connection, open(SCHEMA) as schema:
            connection.executescript(schema.read())
    server = Server(("127.0.0.1", int(port)), Handler)
    server.user, server.password, server.dbfile = user, password, dbfile
    print("tds_server listening on 127.0.0.1:%s" % port, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
