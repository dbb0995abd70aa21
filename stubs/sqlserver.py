#!/usr/bin/env python3
"""Stand-in for SQL Server, for the tests and the example; not SQL Server itself.

It speaks the part of SQL Server's wire protocol (TDS 7.4) that System.Data.SqlClient under Mono
uses, on 127.0.0.1 port 1433, and hands the SQL to SQLite, which does the real work.
python3 stubs/sqlserver.py [command ...] makes a fresh database in a temporary folder, runs
src/Tablas.sql and stubs/Datos.sql on it, and serves; given a command, it runs it while serving
and exits with its exit code."""
import datetime, os, re, socketserver, sqlite3, struct, subprocess, sys, tempfile, threading

HERE = os.path.dirname(os.path.abspath(__file__))
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])
NVARCHAR, INTN, FLTN = 0xE7, 0x26, 0x6D


def text(value):  # B_VARCHAR: the length in characters in one byte, then UTF-16
    return bytes([len(value)]) + value.encode('utf-16-le')


def token(kind, body):
    return struct.pack('<BH', kind, len(body)) + body


def done(status=0, count=0):
    return struct.pack('<BHHQ', 0xFD, status, 0, count)


def envchange(kind, new=b'', old=b''):
    return token(0xE3, bytes([kind, len(new)]) + new + bytes([len(old)]) + old)


def error(message):
    body = struct.pack('<IBBH', 50000, 1, 16, len(message)) + message.encode('utf-16-le')
    return token(0xAA, body + text('sqlserver.py') + text('') + struct.pack('<I', 1)) + done(0x02)


def convert(size, value, style):
    """CONVERT(VARCHAR(size), value, 103): dd/mm/yyyy of an ISO date; other text as it is."""
    if value is None:
        return None
    iso = re.match(r'(\d{4})-(\d\d)-(\d\d)', str(value))
    return '%s/%s/%s' % iso.group(3, 2, 1) if iso else str(value)[:size]


def connect(path):
    db = sqlite3.connect(path, timeout=30, isolation_level=None, check_same_thread=False)
    db.create_function('GETDATE', 0, lambda: datetime.datetime.now().strftime('%Y-%m-%d %H:%M:%S'))
    db.create_function('CONVERT', 3, convert)
    return db


def run(db, sql, values):
    """Runs one T-SQL statement made SQLite's, and answers with its rows or its count."""
    sql = re.sub(r'\bISNULL\(', 'IFNULL(', sql, flags=re.I)
    sql = re.sub(r'\bCONVERT\(VARCHAR\((\d+)\)', r'CONVERT(\1', sql, flags=re.I)
    sql = re.sub(r"\+(?=\s*')|(?<=')\s*\+", '||', sql)
    cur = db.execute(sql, values)
    if cur.description is None:
        return done(0x10, max(cur.rowcount, 0))
    rows, kinds = cur.fetchall(), []
    out = [struct.pack('<BH', 0x81, len(cur.description))]
    for i, column in enumerate(cur.description):
        types = {type(row[i]) for row in rows if row[i] is not None}
        kind = INTN if types == {int} else FLTN if types and types <= {int, float} else NVARCHAR
        info = bytes([kind, 8]) if kind != NVARCHAR else bytes([kind]) + struct.pack('<H', 8000) + COLLATION
        out.append(struct.pack('<IH', 0, 1) + info + text(column[0]))
        kinds.append(kind)
    for row in rows:
        out.append(b'\xd1')
        for kind, value in zip(kinds, row):
            if value is None:
                out.append(b'\xff\xff' if kind == NVARCHAR else b'\x00')
            elif kind == NVARCHAR:
                data = str(value).encode('utf-16-le')
                out.append(struct.pack('<H', len(data)) + data)
            else:
                out.append(b'\x08' + struct.pack('<q' if kind == INTN else '<d', value))
    return b''.join(out) + done(0x10, len(rows))


def parameters(data, pos):
    """The parameters of an RPC call, as (name, value) pairs."""
    found = []
    while pos < len(data):
        size = data[pos]
        name = data[pos + 1:pos + 1 + 2 * size].decode('utf-16-le')
        pos += 2 + 2 * size
        kind = data[pos]
        if kind == INTN:
            size = data[pos + 2]
            value = int.from_bytes(data[pos + 3:pos + 3 + size], 'little', signed=True) if size else None
            pos += 3 + size
        elif kind == NVARCHAR:
            size, = struct.unpack_from('<H', data, pos + 8)
            value = None if size == 0xFFFF else data[pos + 10:pos + 10 + size].decode('utf-16-le')
            pos += 10 + (0 if value is None else size)
        else:
            raise sqlite3.NotSupportedError('parameter type 0x%02X is not served' % kind)
        found.append((name, value))
    return found


class Client(socketserver.StreamRequestHandler):
    path = None

    def handle(self):
        db = connect(self.path)
        while True:
            kind, data = self.receive()
            if kind is None:
                break
            try:
                reply = self.answer(db, kind, data)
            except sqlite3.Error as e:
                reply = error(str(e))
            for start in range(0, max(len(reply), 1), 4088):
                chunk = reply[start:start + 4088]
                last = start + 4088 >= len(reply)
                self.wfile.write(struct.pack('>BBHHBB', 4, last, len(chunk) + 8, 0, 1, 0) + chunk)
        db.close()

    def receive(self):
        data = b''
        while True:
            head = self.rfile.read(8)
            if len(head) < 8:
                return None, None
            kind, status, size = struct.unpack('>BBH', head[:4])
            data += self.rfile.read(size - 8)
            if status & 1:
                return kind, data

    def answer(self, db, kind, data):
        if kind == 0x12:  # PRELOGIN: VERSION, ENCRYPTION not supported, INSTOPT, THREADID, MARS off
            options = [b'\x10\0\0\0\0\0', b'\x02', b'\0', b'\0\0\0\0', b'\0']
            head, body = b'', b''
            for number, value in enumerate(options):
                head += struct.pack('>BHH', number, 5 * len(options) + 1 + len(body), len(value))
                body += value
            return head + b'\xff' + body
        if kind == 0x10:  # LOGIN7: no credential check
            ack = token(0xAD, b'\x01\x74\x00\x00\x04' + text('sqlserver.py') + b'\x01\0\0\0')
            return envchange(7, COLLATION) + ack + done()
        if kind == 0x06:  # attention
            return done(0x20)
        start, = struct.unpack_from('<I', data)  # the length of ALL_HEADERS
        if kind == 0x01:
            return run(db, data[start:].decode('utf-16-le'), {})
        if kind == 0x03:  # sp_executesql: the statement, its declarations, then the values
            found = parameters(data, start + 6)
            return run(db, found[0][1], {name[1:]: value for name, value in found[2:]})
        request, = struct.unpack_from('<H', data, start)  # transaction manager: 5 begin, 7 commit, 8 rollback
        db.execute({5: 'BEGIN', 7: 'COMMIT', 8: 'ROLLBACK'}[request])
        descriptor = struct.pack('<Q', 1)
        changed = envchange(8, descriptor) if request == 5 else envchange(request + 2, b'', descriptor)
        return changed + done()


def main():
    with tempfile.TemporaryDirectory() as folder:
        Client.path = os.path.join(folder, 'bd.sqlite')
        db = connect(Client.path)
        db.execute('PRAGMA journal_mode=WAL')
        for name in ('../src/Tablas.sql', 'Datos.sql'):
            with open(os.path.join(HERE, name), encoding='utf-8') as script:
                db.executescript(script.read())
        db.close()
        socketserver.ThreadingTCPServer.allow_reuse_address = True
        server = socketserver.ThreadingTCPServer(('127.0.0.1', 1433), Client)
        server.daemon_threads = True
        if len(sys.argv) < 2:
            server.serve_forever()
        threading.Thread(target=server.serve_forever, daemon=True).start()
        code = subprocess.call(sys.argv[1:])
        server.shutdown()
    sys.exit(code)


if __name__ == '__main__':
    main()
