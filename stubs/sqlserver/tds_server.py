#!/usr/bin/env python3
"""Stand-in for SQL Server: a small TDS 7.4 server on 127.0.0.1 that hands the SQL it gets on to
SQLite, one file a database (<name>.db in the data folder).

It serves what this project's code sends through Microsoft.Data.SqlClient: login with SQL
authentication and Initial Catalog, SQL batches, sp_executesql with parameters, `use`, db_name(),
serverproperty('productversion'), left(), sys.databases / sysdatabases, sysobjects, what
SqlConnection.GetSchema("Databases") runs, `create database`, `create proc` and `create function`
recorded as objects, T-SQL type names (nvarchar(max), varbinary(max), int identity). A failing
statement comes back as a SQL error with SQLite's message. Encryption is not supported: connection
strings carry Encrypt=false.

Usage: python3 tds_server.py --port 14330 --data ./data
"""
import argparse
import datetime
import os
import re
import socketserver
import sqlite3
import struct
import sys

COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])
PACKET = 4096
DATA = '.'


class SqlError(Exception):
    def __init__(self, number, message):
        super().__init__(message)
        self.number = number


def utf16(s):
    return s.encode('utf-16-le')


def b_varchar(s):
    return bytes([len(utf16(s)) // 2]) + utf16(s)


def us_varchar(s):
    return struct.pack('<H', len(utf16(s)) // 2) + utf16(s)


def token(kind, body):
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def done(status=0, cmd=0, count=0, kind=0xFD):
    return struct.pack('<BHHQ', kind, status, cmd, count)


def env_change(kind, new, old):
    return token(0xE3, bytes([kind]) + b_varchar(new) + b_varchar(old))


def error(number, message):
    body = struct.pack('<iBB', number, 1, 16) + us_varchar(message) + b_varchar('stand-in') + b_varchar('')
    return token(0xAA, body + struct.pack('<i', 1))


def db_file(name):
    """Path of an existing database file, names compared without case; None when missing."""
    for entry in os.listdir(DATA):
        if entry.lower() == name.lower() + '.db':
            return os.path.join(DATA, entry)
    return None


def database_names():
    return sorted(entry[:-3] for entry in os.listdir(DATA) if entry.endswith('.db'))


def split_statements(sql):
    """Splits a batch at semicolons outside strings, brackets and comments."""
    parts, current = [], ''
    for piece in re.findall(r"'(?:[^']|'')*'?|\[[^\]]*\]?|--[^\n]*|/\*.*?\*/|;|[^';\[/-]+|.", sql, re.S):
        if piece == ';':
            parts.append(current)
            current = ''
        else:
            current += piece
    return [p for p in parts + [current] if p.strip()]


def translate(sql):
    """T-SQL names and types that SQLite spells otherwise."""
    sql = re.sub(r"\bN'", "'", sql)
    sql = re.sub(r'(?i)\bdbo\.', '', sql)
    sql = re.sub(r'(?i)\bmaster\.\.sysdatabases\b|\bsys\.databases\b', 'sysdatabases', sql)
    sql = re.sub(r'(?i)\(\s*max\s*\)', '', sql)
    return re.sub(r'(?i)\bint\s+identity(\s*\(\s*\d+\s*,\s*\d+\s*\))?(\s+not\s+null)?(\s+primary\s+key)?',
                  'integer primary key autoincrement', sql)


def column(values):
    """COLMETADATA entry and a value encoder for one result column."""
    kinds = {type(v) for v in values if v is not None}
    if kinds and kinds <= {int}:
        size = 4 if all(v is None or -2 ** 31 <= v < 2 ** 31 for v in values) else 8
        fmt = '<i' if size == 4 else '<q'
        return bytes([0x26, size]), lambda v: b'\0' if v is None else bytes([size]) + struct.pack(fmt, v)
    if kinds and kinds <= {int, float}:
        return bytes([0x6D, 8]), lambda v: b'\0' if v is None else b'\x08' + struct.pack('<d', v)
    if kinds == {bytes}:
        typeinfo, encode = bytes([0xA5]), bytes
    else:
        typeinfo, encode = bytes([0xE7]), lambda v: utf16(str(v))
    plp = any(v is not None and len(encode(v)) > 8000 for v in values)
    typeinfo += struct.pack('<H', 0xFFFF if plp else 8000) + (COLLATION if typeinfo[0] == 0xE7 else b'')

    def value(v):
        if v is None:
            return b'\xff' * 8 if plp else b'\xff\xff'
        raw = encode(v)
        if not plp:
            return struct.pack('<H', len(raw)) + raw
        return struct.pack('<Q', len(raw)) + (struct.pack('<I', len(raw)) + raw if raw else b'') + b'\0\0\0\0'
    return typeinfo, value


def result_set(description, rows):
    cols = [column([r[i] for r in rows]) for i in range(len(description))]
    out = b'\x81' + struct.pack('<H', len(cols))
    for d, (typeinfo, _) in zip(description, cols):
        out += struct.pack('<IH', 0, 1) + typeinfo + b_varchar(d[0])
    for r in rows:
        out += b'\xd1' + b''.join(encode(v) for (_, encode), v in zip(cols, r))
    return out


def read_plp(data, pos):
    total = struct.unpack_from('<Q', data, pos)[0]
    pos += 8
    if total == 0xFFFFFFFFFFFFFFFF:
        return None, pos
    raw = b''
    while True:
        size = struct.unpack_from('<I', data, pos)[0]
        pos += 4
        if size == 0:
            return raw, pos
        raw += data[pos:pos + size]
        pos += size


def read_value(data, pos):
    """One RPC parameter value (TYPE_INFO then the value) as a Python value."""
    kind = data[pos]
    pos += 1
    if kind in (0x26, 0x68, 0x6D):  # INTN, BITN, FLTN
        size = data[pos + 1]
        raw = data[pos + 2:pos + 2 + size]
        pos += 2 + size
        if size == 0:
            return None, pos
        if kind == 0x6D:
            return struct.unpack('<d' if size == 8 else '<f', raw)[0], pos
        return int.from_bytes(raw, 'little', signed=True), pos
    if kind in (0xE7, 0xEF, 0xA7, 0xAF, 0xA5, 0xAD):  # n/var/char, var/binary
        maxlen = struct.unpack_from('<H', data, pos)[0]
        pos += 2 + (5 if kind in (0xE7, 0xEF, 0xA7, 0xAF) else 0)
        if maxlen == 0xFFFF:
            raw, pos = read_plp(data, pos)
        else:
            size = struct.unpack_from('<H', data, pos)[0]
            raw = None if size == 0xFFFF else data[pos + 2:pos + 2 + size]
            pos += 2 + (0 if raw is None else size)
        if raw is None or kind in (0xA5, 0xAD):
            return raw, pos
        return raw.decode('utf-16-le' if kind in (0xE7, 0xEF) else 'cp1252'), pos
    raise SqlError(8016, 'Parameter type 0x%02X is not supported by the stand-in.' % kind)


class Session(socketserver.BaseRequestHandler):
    def handle(self):
        self.db = None
        self.name = self.login_name = 'master'
        while True:
            message = self.read_message()
            if message is None:
                return
            kind, status, data = message
            if kind == 0x12:
                self.send(self.prelogin())
            elif kind == 0x10:
                self.login(data)
            elif kind in (0x01, 0x03):
                if status & 0x18 and self.name != self.login_name:
                    self.open(self.login_name)
                self.send(self.batch(data) if kind == 0x01 else self.rpc(data))
            else:
                self.send(done(0x20 if kind == 0x06 else 0))

    def read_message(self):
        payload, first = b'', None
        while True:
            header = self.recv(8)
            if header is None:
                return None
            kind, status, length = struct.unpack('>BBH', header[:4])
            body = self.recv(length - 8)
            if body is None:
                return None
            first = status if first is None else first
            payload += body
            if status & 0x01:
                return kind, first, payload

    def recv(self, size):
        data = b''
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                return None
            data += chunk
        return data

    def send(self, payload):
        for i in range(0, max(len(payload), 1), PACKET - 8):
            chunk = payload[i:i + PACKET - 8]
            last = i + PACKET - 8 >= len(payload)
            self.request.sendall(struct.pack('>BBHHBB', 0x04, 1 if last else 0, len(chunk) + 8, 0, 1, 0) + chunk)

    def prelogin(self):
        options = [(0, bytes([12, 0, 0x07, 0xD0, 0, 0])), (1, b'\x02'), (2, b'\0'), (4, b'\0')]
        offset, head, body = 5 * len(options) + 1, b'', b''
        for number, value in options:
            head += struct.pack('>BHH', number, offset + len(body), len(value))
            body += value
        return head + b'\xff' + body

    def login(self, data):
        ib, cch = struct.unpack_from('<HH', data, 68)
        self.login_name = data[ib:ib + cch * 2].decode('utf-16-le') or 'master'
        try:
            self.open(self.login_name)
        except SqlError:
            self.send(error(4060, 'Cannot open database "%s" requested by the login. The login failed.'
                            % self.login_name) + done(0x02))
            return
        ack = token(0xAD, b'\x01' + bytes([0x74, 0, 0, 0x04]) + b_varchar('SQL Server stand-in') + bytes([12, 0, 0x07, 0xD0]))
        collation = token(0xE3, b'\x07\x05' + COLLATION + b'\x00')
        self.send(env_change(1, self.name, 'master') + collation + ack + done())

    def open(self, name):
        path = db_file(name)
        if path is None:
            raise SqlError(911, "Database '%s' does not exist. Make sure that the name is entered correctly." % name)
        if self.db is not None:
            self.db.close()
        self.name = os.path.basename(path)[:-3]
        self.db = sqlite3.connect(path, isolation_level=None, timeout=30, check_same_thread=False)
        self.db.execute('create table if not exists _objects (name text primary key collate nocase, xtype text)')
        self.db.execute("create temp view sysobjects as select name, 'U' as xtype from main.sqlite_master "
                        "where type = 'table' and name not like 'sqlite%' and name <> '_objects' "
                        "union all select name, xtype from main._objects")
        self.db.execute('create temp table sysdatabases (name text collate nocase, dbid int, database_id int, '
                        'crdate text, create_date text)')
        self.db.create_function('db_name', 0, lambda: self.name)
        self.db.create_function('serverproperty', 1, lambda p: '12.0.2000.8' if p.lower() == 'productversion' else None)
        self.db.create_function('left', 2, lambda s, n: None if s is None else str(s)[:n])
        return self.name

    def batch(self, data):
        skip = struct.unpack_from('<I', data, 0)[0]
        body, status = self.execute(data[skip:].decode('utf-16-le'), {}, 0xFD)
        return body + done(status)

    def rpc(self, data):
        pos = struct.unpack_from('<I', data, 0)[0]
        size = struct.unpack_from('<H', data, pos)[0]
        proc = struct.unpack_from('<H', data, pos + 2)[0] if size == 0xFFFF else None
        pos += 4 + (2 if size == 0xFFFF else size * 2)
        values = []
        try:
            while pos < len(data) and data[pos] not in (0x80, 0xFE, 0xFF):
                size = data[pos]
                name = data[pos + 1:pos + 1 + size * 2].decode('utf-16-le')
                value, pos = read_value(data, pos + 2 + size * 2)
                values.append((name, value))
            if proc != 10:
                raise SqlError(2812, 'Only sp_executesql is served by the stand-in.')
        except SqlError as e:
            return error(e.number, str(e)) + done(0x02, kind=0xFE)
        params = {name.lstrip('@'): value for name, value in values[2:]}
        body, status = self.execute(values[0][1], params, 0xFF)
        return body + struct.pack('<Bi', 0x79, 0) + done(status, kind=0xFE)

    def execute(self, sql, params, kind):
        """Runs each statement of a batch, stopping at the first error: (tokens, error status)."""
        out, status = b'', 0
        for statement in split_statements(sql):
            try:
                tokens, status, cmd, count = self.statement(statement.strip(), params)
                out += tokens + done(status | 0x01, cmd, count, kind)
            except (SqlError, sqlite3.Error) as e:
                out += error(getattr(e, 'number', 50000), str(e))
                status = 0x02
                break
        return out, status & 0x02

    def statement(self, sql, params):
        """One statement: (tokens, DONE status, DONE command, row count)."""
        m = re.match(r'(?is)use\s+\[?([^\]\s]+)\]?$', sql)
        if m:
            old = self.name
            return env_change(1, self.open(m.group(1)), old), 0, 0, 0
        m = re.match(r'(?is)create\s+database\s+\[?([^\]\s]+)\]?$', sql)
        if m:
            if db_file(m.group(1)):
                raise SqlError(1801, "Database '%s' already exists. Choose a different database name." % m.group(1))
            sqlite3.connect(os.path.join(DATA, m.group(1) + '.db')).close()
            return b'', 0, 0, 0
        m = re.match(r'(?is)(create|alter)\s+(proc|procedure|function)\s+(?:dbo\.)?\[?(\w+)', sql)
        if m:
            exists = self.db.execute('select count(*) from sysobjects where name = ?', (m.group(3),)).fetchone()[0]
            if m.group(1).lower() == 'create' and exists:
                raise SqlError(2714, "There is already an object named '%s' in the database." % m.group(3))
            if m.group(1).lower() == 'alter' and not exists:
                raise SqlError(208, "Invalid object name '%s'." % m.group(3))
            xtype = 'P' if m.group(2).lower().startswith('proc') else 'FN'
            self.db.execute('insert or replace into _objects values (?, ?)', (m.group(3), xtype))
            return b'', 0, 0, 0
        # GetSchema("Databases"): the ELSE branch runs, since master..sysdatabases exists here.
        m = re.match(r"(?is)if\s+object_id\('[^']*'\)\s+is\s+null\s+.*?\belse\s+exec\s+sp_executesql\s+N'((?:[^']|'')*)'", sql)
        if m:
            sql = m.group(1).replace("''", "'")
        sql = translate(sql)
        if 'sysdatabases' in sql.lower():
            self.db.execute('delete from sysdatabases')
            for i, name in enumerate(database_names()):
                created = datetime.datetime.fromtimestamp(os.path.getmtime(db_file(name))).isoformat(' ')
                self.db.execute('insert into sysdatabases values (?, ?, ?, ?, ?)', (name, i + 1, i + 1, created, created))
        cursor = self.db.execute(sql, params)
        if cursor.description:
            rows = cursor.fetchall()
            return result_set(cursor.description, rows), 0x10, 0xC1, len(rows)
        return b'', 0x10 if cursor.rowcount >= 0 else 0, 0, max(cursor.rowcount, 0)


def main():
    global DATA
    parser = argparse.ArgumentParser(description='SQL Server stand-in over SQLite')
    parser.add_argument('--port', type=int, default=14330)
    parser.add_argument('--data', default='data')
    args = parser.parse_args()
    DATA = os.path.abspath(args.data)
    os.makedirs(DATA, exist_ok=True)
    sqlite3.connect(os.path.join(DATA, 'master.db')).close()
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    with socketserver.ThreadingTCPServer(('127.0.0.1', args.port), Session) as server:
        print('listening on 127.0.0.1:%d, data in %s' % (args.port, DATA), flush=True)
        server.serve_forever()


if __name__ == '__main__':
    sys.exit(main())
