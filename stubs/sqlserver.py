# Stand-in for SQL Server: answers the part of TDS that Mono's SqlClient sends for this project on
# 127.0.0.1 and runs each statement on SQLite. Usage: python3 sqlserver.py PORT SCHEMA.sql
import datetime, re, signal, socket, socketserver, sqlite3, struct, sys, tempfile

folder = tempfile.TemporaryDirectory()
db_file = folder.name + '/db'
sqlite3.connect(db_file).executescript(open(sys.argv[2]).read())
COLL = b'\x09\x04\0\0\0'
ucs = lambda s: s.encode('utf-16-le')
env = lambda kind, new=b'': b'\xe3' + struct.pack('<HBB', len(new) + 3, kind, len(new)) + new + b'\0'
done = lambda status=0, count=0: b'\xfd' + struct.pack('<HHQ', status, 0, count)
value = lambda v: b'\x09\x01' + struct.pack('<Q', v) if type(v) is int else struct.pack('<H', 2 * len(v)) + ucs(v)


class Client(socketserver.BaseRequestHandler):
    def handle(self):
        self.db = sqlite3.connect(db_file, isolation_level=None, timeout=60)
        self.db.create_function('GETDATE', 0, lambda: str(datetime.datetime.now()))
        data = b''
        while head := self.request.recv(8, socket.MSG_WAITALL):
            kind, status, size = struct.unpack('>BBH', head[:4])
            data += self.request.recv(size - 8, socket.MSG_WAITALL)
            if status & 1:
                try:
                    reply = self.answer(kind, data)
                except Exception as e:
                    text = ucs(str(e))
                    reply = b'\xaa' + struct.pack('<HIBBH', len(text) + 14, 50000, 1, 16, len(text) // 2) + text + bytes(6) + done(2)
                for i in range(0, len(reply), 4000):
                    self.request.sendall(struct.pack('>BBHI', 4, i + 4000 >= len(reply), len(reply[i:i + 4000]) + 8, 256) + reply[i:i + 4000])
                data = b''

    def answer(self, kind, data):
        if kind == 0x12:
            return b'\1\0\6\0\1\xff\2'
        if kind == 0x10:
            return env(7, COLL) + b'\xad\x10\0\1\x74\0\0\4\3' + ucs('TDS') + bytes(4) + done()
        data = data[data[0]:]
        if kind == 14:
            if data[0] == 5:
                self.db.execute('BEGIN IMMEDIATE')
                return env(8, bytes(7) + b'\1') + done()
            if self.db.in_transaction:
                self.db.execute('COMMIT' if data[0] == 7 else 'ROLLBACK')
            return env(data[0] + 2) + done()
        params, i = {}, 6
        while kind == 3 and i < len(data):
            name = data[i + 1:i + 1 + 2 * data[i]].decode('utf-16-le')[1:]
            i += 2 + 2 * data[i]
            text = data[i] == 0xE7
            start, size = (i + 10, struct.unpack('<H', data[i + 8:i + 10])[0]) if text else (i + 3, data[i + 2])
            v, i = data[start:start + size], start + size
            params.setdefault(name, v.decode('utf-16-le') if text else int.from_bytes(v, 'little', signed=True))
        sql = (params.pop('') if kind == 3 else data.decode('utf-16-le')).replace('ISNULL(', 'IFNULL(').replace(' WITH (UPDLOCK, HOLDLOCK)', '')
        declare = re.match(r'DECLARE @(\w+) .*? SET @\1 = (\(.*\)) (INSERT .*)', sql, re.S)
        if declare:
            params[declare[1]] = self.db.execute('SELECT ' + declare[2]).fetchone()[0]
            sql = declare[3]
        cursor = self.db.execute(sql, params)
        if not cursor.description:
            return done(0x10, max(cursor.rowcount, 0))
        rows = cursor.fetchall()
        reply = b'\x81' + struct.pack('<H', len(cursor.description))
        for n, column in enumerate(cursor.description):
            numeric = rows and type(rows[0][n]) is int
            reply += bytes(4) + b'\1\0' + (b'\x6c\x09\x12\0' if numeric else b'\xe7\x40\x1f' + COLL) + bytes([len(column[0])]) + ucs(column[0])
        return reply + b''.join(b'\xd1' + b''.join(map(value, row)) for row in rows) + done(0x10, len(rows))


signal.signal(signal.SIGTERM, lambda *_: sys.exit())
socketserver.ThreadingTCPServer.daemon_threads = True
socketserver.ThreadingTCPServer(('127.0.0.1', int(sys.argv[1])), Client).serve_forever()
