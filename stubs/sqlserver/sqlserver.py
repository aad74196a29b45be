#!/usr/bin/env python3
"""A plain stand-in for SQL Server, for running and testing this project where no SQL Server
can be had. It is not SQL Server: it speaks enough of TDS 7.4 for System.Data.SqlClient (no
encryption) and runs the T-SQL that this project sends on SQLite, one file per database in
--data, with 'master' and its sysdatabases table always there. Everything it returns is read
from what it stored.

    python3 sqlserver.py --port 14330 --data DIR [--major 15]
"""
import argparse, os, re, socketserver, sqlite3, struct

TOKEN = re.compile(r"\s+|--[^\n]*|N?'(?:[^']|'')*'|\[[^\]]*\]|\"[^\"]*\"|@@?\w+|0x[0-9a-fA-F]+|\d+(?:\.\d+)?|\w+|<>|<=|>=|!=|.", re.S)
STARTS = {'SELECT', 'INSERT', 'UPDATE', 'DELETE', 'CREATE', 'DROP', 'ALTER', 'USE', 'EXEC', 'EXECUTE',
          'RAISERROR', 'RETURN', 'IF', 'ELSE', 'BEGIN', 'END'}
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])
DONE, DONEPROC, DONEINPROC = 0xFD, 0xFE, 0xFF
ARGS = None


class SqlError(Exception):
    def __init__(self, number, message, severity=16, state=1):
        super().__init__(message)
        self.number, self.severity, self.state = number, severity, state


class Return(Exception):
    pass


def bvarchar(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def usvarchar(s):
    return struct.pack('<H', len(s)) + s.encode('utf-16-le')


def envchange(kind, new, old):
    body = bytes([kind]) + new + old
    return bytes([0xE3]) + struct.pack('<H', len(body)) + body


def done(kind, status, count=0):
    return struct.pack('<BHHQ', kind, status, 0, count)


def error_token(e):
    body = (struct.pack('<iBB', e.number, e.state, e.severity) + usvarchar(str(e)) + bvarchar('sqlserver-stand-in')
            + bvarchar('') + struct.pack('<i', 1))
    return bytes([0xAA]) + struct.pack('<H', len(body)) + body


def db_file(name):
    return os.path.join(ARGS.data, name.lower() + '.sqlite')


def init_database(name):
    """Creates the database's file with its table of stored procedures, and lists it in master."""
    for file, sql in ((name, 'CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)'),
                      ('master', 'CREATE TABLE IF NOT EXISTS sysdatabases (name TEXT PRIMARY KEY COLLATE NOCASE)')):
        conn = sqlite3.connect(db_file(file))
        conn.execute(sql)
        conn.commit()
        conn.close()
    conn = sqlite3.connect(db_file('master'))
    conn.execute('INSERT OR IGNORE INTO sysdatabases (name) VALUES (?)', (name,))
    conn.commit()
    conn.close()


def sysobjects(schema):
    return ("(SELECT rowid AS id, name, 'U' AS type FROM %ssqlite_master WHERE type = 'table' UNION ALL "
            "SELECT -rowid, name, 'P' FROM %s__procs)" % (schema, schema))


def proc_name(name):
    return re.sub(r'^dbo\.', '', name.replace('[', '').replace(']', ''), flags=re.I)


def split_args(text):
    """The comma-separated arguments inside the first pair of parentheses of text."""
    args, depth, start = [], 0, None
    for m in TOKEN.finditer(text):
        t = m.group()
        if t == '(':
            depth += 1
            if depth == 1:
                start = m.end()
                continue
        elif t == ')':
            depth -= 1
        if depth == 0 and start is not None or depth == 1 and t == ',':
            args.append(text[start:m.start()])
            start = m.end()
            if depth == 0:
                return args
    return args


class Session:
    def __init__(self, database):
        self.conn, self.current = None, None
        self.use(database)
        self.login_database = self.current

    def use(self, name):
        name = name.strip('[]')
        if not os.path.exists(db_file(name)):
            raise SqlError(911, "Database '%s' does not exist. Make sure that the name is entered correctly." % name)
        if self.conn:
            self.conn.close()
        self.conn = sqlite3.connect(db_file(name), isolation_level=None, timeout=10, check_same_thread=False)
        old, self.current, self.attached = self.current, name, {name.lower()}
        return envchange(1, bvarchar(name), bvarchar(old or ''))

    def translate(self, sql):
        """T-SQL to SQLite: names in brackets, N'' literals, three-part names and sysobjects."""
        for name in re.findall(r'\[?(\w+)\]?\s*\.\s*\[?dbo\]?\s*\.', sql):
            if name.lower() not in self.attached and os.path.exists(db_file(name)):
                self.conn.execute('ATTACH DATABASE ? AS "%s"' % name.lower(), (db_file(name),))
                self.attached.add(name.lower())
        sql = re.sub(r"N?('(?:[^']|'')*')|\[([^\]]*)\]", lambda m: m.group(1) or '"%s"' % m.group(2), sql)

        def schema(name):
            return '' if not name or name.lower() == self.current.lower() else '"%s".' % name

        def rewrite(m):
            if m.group('literal'):
                return m.group()
            if m.group('objectid') is not None:
                parts = [p.strip('[]"') for p in m.group('objectid').split('.')]
                return "(SELECT id FROM %s WHERE name = '%s' COLLATE NOCASE)" % (
                    sysobjects(schema(parts[0] if len(parts) == 3 else None)), parts[-1].replace("'", "''"))
            if m.group('dbo') or m.group('sys2'):
                prefix = schema(m.group('db'))
                return sysobjects(prefix) if m.group('sys') or m.group('sys2') else prefix
            return str(ARGS.major << 24) if m.group('version') else ''
        sql = re.sub(r"""(?P<literal>'(?:[^']|'')*')|OBJECT_ID\s*\(\s*'(?P<objectid>[^']*)'\s*\)"""
                     r"""|(?:"?(?P<db>\w+)"?\s*\.\s*)?(?P<dbo>"?\bdbo"?\s*\.\s*)(?P<sys>sysobjects\b)?|(?P<sys2>\bsysobjects\b)"""
                     r"""|(?P<version>@@MICROSOFTVERSION)|\bCOLLATE\s+\w+|\b(?:NON)?CLUSTERED\b"""
                     r"""|\bWITH\s*\(?\s*FILLFACTOR\s*=\s*\d+\s*\)?""", rewrite, sql, flags=re.I)
        return re.sub(r'\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(.*?)PRIMARY\s+KEY', r'INTEGER\1PRIMARY KEY AUTOINCREMENT',
                      sql, flags=re.I)

    def query(self, sql, params):
        try:
            return self.conn.execute(self.translate(sql), params)
        except sqlite3.Error as e:
            text = str(e)
            raise SqlError(208 if 'no such table' in text else 2714 if 'already exists' in text else 102, text)

    def value(self, expression, params):
        return self.query('SELECT ' + expression, params).fetchone()[0]

    # Parsing: a batch is a list of statements; IF, BEGIN ... END and CREATE PROCEDURE are nested.
    def parse(self, sql):
        tokens = [(m.group(), m.group().upper(), m.start(), m.end()) for m in TOKEN.finditer(sql)
                  if not m.group().isspace() and not m.group().startswith('--')]
        nodes, i = [], 0
        while i < len(tokens):
            node, i = self.statement(sql, tokens, i)
            nodes.append(node)
        return nodes

    def statement(self, sql, t, i):
        while i < len(t) and t[i][0] == ';':
            i += 1
        if i == len(t):
            return ('block', []), i
        word = t[i][1]
        if word == 'BEGIN':
            body, i = [], i + 1
            while i < len(t) and t[i][1] != 'END':
                node, i = self.statement(sql, t, i)
                body.append(node)
            return ('block', body), i + 1
        if word == 'CREATE' and i + 1 < len(t) and t[i + 1][1] in ('PROC', 'PROCEDURE'):
            return ('sql', sql[t[i][2]:]), len(t)
        j, depth = i + 1, 0
        while j < len(t) and not (depth == 0 and (t[j][0] == ';' or t[j][1] in STARTS)):
            depth += (t[j][0] == '(') - (t[j][0] == ')')
            j += 1
        if word != 'IF':
            return ('sql', sql[t[i][2]:t[j - 1][3]]), j + (j < len(t) and t[j][0] == ';')
        condition = sql[t[i + 1][2]:t[j - 1][3]]
        then, j = self.statement(sql, t, j)
        if j < len(t) and t[j][1] == 'ELSE':
            otherwise, j = self.statement(sql, t, j + 1)
            return ('if', condition, then, otherwise), j
        return ('if', condition, then, None), j

    def run(self, nodes, params, out, kind):
        for node in nodes:
            if node[0] == 'block':
                self.run(node[1], params, out, kind)
            elif node[0] == 'if':
                branch = node[2] if self.value('CASE WHEN %s THEN 1 ELSE 0 END' % node[1], params) else node[3]
                if branch:
                    self.run([branch], params, out, kind)
            else:
                self.execute(node[1], params, out, kind)

    def execute(self, sql, params, out, kind):
        words = sql.split(None, 2) + ['', '']
        first = re.match(r'\w*', sql).group().upper()
        head = first + ' ' + words[1].upper()
        if first == 'USE':
            out.append(self.use(words[1]))
        elif head == 'CREATE DATABASE':
            name = words[2].split()[0].strip('[];')
            if os.path.exists(db_file(name)):
                raise SqlError(1801, "Database '%s' already exists. Choose a different database name." % name)
            init_database(name)
        elif head == 'ALTER DATABASE':
            pass
        elif head in ('CREATE PROC', 'CREATE PROCEDURE', 'DROP PROC', 'DROP PROCEDURE'):
            name = proc_name(words[2].split()[0].rstrip(';'))
            if first == 'DROP':
                self.query('DELETE FROM __procs WHERE name = ?', (name,))
            else:
                self.query('INSERT INTO __procs (name, body) VALUES (?, ?)', (name, sql))
        elif first in ('EXEC', 'EXECUTE'):
            expression = split_args(sql)[0]
            expression = re.sub(r"(N?'(?:[^']|'')*')|\+", lambda m: m.group(1) or '||', expression)
            self.run(self.parse(self.value(expression, params)), {}, out, kind)
        elif first == 'RAISERROR':
            values = self.query('SELECT ' + ', '.join(split_args(sql)), params).fetchone()
            message = re.sub(r'%[-+ 0#]*\d*[sdi]', '%s', values[0]) % tuple(values[3:])
            out.append(error_token(SqlError(50000, message, values[1], values[2])))
        elif first == 'RETURN':
            raise Return()
        else:
            cursor = self.query(sql, params)
            rows = cursor.fetchall() if cursor.description else []
            if cursor.description:
                out.append(result_set([d[0] for d in cursor.description], rows))
            out.append(done(kind, 0x11, len(rows) if cursor.description else max(cursor.rowcount, 0)))

    def batch(self, sql, params, kind=DONE):
        out = []
        try:
            self.run(self.parse(sql), params, out, DONEINPROC if kind == DONEPROC else DONE)
        except Return:
            pass
        except SqlError as e:
            out.append(error_token(e))
        failed = any(part[0] == 0xAA for part in out)
        if kind == DONEPROC:
            out.append(struct.pack('<Bi', 0x79, 0))
        return b''.join(out) + done(kind, 0x02 if failed else 0)

    def procedure(self, name, params):
        name = proc_name(name)
        if name.lower() == 'sp_executesql':
            statement = params[0][1]
            return self.batch(statement, {n.lstrip('@'): v for n, v in params[2:]}, DONEPROC)
        row = self.conn.execute('SELECT body FROM __procs WHERE name = ?', (name,)).fetchone()
        if not row:
            return error_token(SqlError(2812, "Could not find stored procedure '%s'." % name)) + done(DONEPROC, 2)
        body = re.match(r'(?is)\s*CREATE\s+PROC(?:EDURE)?\s+\S+.*?\bAS\b(.*)$', row[0]).group(1)
        return self.batch(body, {n.lstrip('@'): v for n, v in params}, DONEPROC)


def result_set(names, rows):
    kinds, meta = [], b''
    for c, name in enumerate(names):
        values = [r[c] for r in rows if r[c] is not None]
        if values and all(isinstance(v, int) for v in values):
            kind = 4 if all(-2 ** 31 <= v < 2 ** 31 for v in values) else 8
            meta += struct.pack('<IHBB', 0, 1, 0x26, kind)
        elif values and all(isinstance(v, (int, float)) for v in values):
            kind = 'f'
            meta += struct.pack('<IHBB', 0, 1, 0x6D, 8)
        else:
            kind = 's'
            meta += struct.pack('<IHBH', 0, 1, 0xE7, 8000) + COLLATION
        kinds.append(kind)
        meta += bvarchar(name)
    out = [bytes([0x81]) + struct.pack('<H', len(names)) + meta]
    for r in rows:
        out.append(b'\xD1')
        for kind, v in zip(kinds, r):
            if v is None:
                out.append(b'\xFF\xFF' if kind == 's' else b'\x00')
            elif kind == 's':
                data = str(v).encode('utf-16-le')
                out.append(struct.pack('<H', len(data)) + data)
            elif kind == 'f':
                out.append(struct.pack('<Bd', 8, v))
            else:
                out.append(bytes([kind]) + v.to_bytes(kind, 'little', signed=True))
    return b''.join(out)


def rpc_parameters(d, pos):
    params = []
    while pos < len(d):
        name = d[pos + 1:pos + 1 + 2 * d[pos]].decode('utf-16-le')
        pos += 1 + 2 * d[pos] + 1
        kind = d[pos]
        if kind in (0x26, 0x6D):
            size = d[pos + 2]
            raw, pos = d[pos + 3:pos + 3 + size], pos + 3 + size
            value = None if not size else int.from_bytes(raw, 'little', signed=True) if kind == 0x26 else \
                struct.unpack('<d' if size == 8 else '<f', raw)[0]
        elif kind == 0xE7:
            maxlen, pos = struct.unpack_from('<H', d, pos + 1)[0], pos + 8
            if maxlen != 0xFFFF:
                size, pos = struct.unpack_from('<H', d, pos)[0], pos + 2
                raw, pos = (None, pos) if size == 0xFFFF else (d[pos:pos + size], pos + size)
            else:
                total, pos, raw = struct.unpack_from('<Q', d, pos)[0], pos + 8, b''
                while total != 2 ** 64 - 1:
                    size, pos = struct.unpack_from('<I', d, pos)[0], pos + 4
                    if not size:
                        break
                    raw, pos = raw + d[pos:pos + size], pos + size
                raw = None if total == 2 ** 64 - 1 else raw
            value = None if raw is None else raw.decode('utf-16-le')
        else:
            raise SqlError(8016, 'The stand-in takes only NVARCHAR, INT and FLOAT parameters (type 0x%02X).' % kind)
        params.append((name, value))
    return params


class Handler(socketserver.BaseRequestHandler):
    def receive(self):
        """One message: its type, its data, and whether its first packet asks for a connection reset."""
        data, status, reset = b'', 0, None
        while not status & 1:
            header = self.read(8)
            if not header:
                return None, None, None
            kind, status, length = struct.unpack('>BBH', header[:4])
            reset = bool(status & 0x18) if reset is None else reset
            data += self.read(length - 8)
        return kind, data, reset

    def read(self, n):
        data = b''
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                return None
            data += chunk
        return data

    def send(self, payload):
        size = self.packet_size - 8
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b'']
        for n, chunk in enumerate(chunks):
            last = n == len(chunks) - 1
            self.request.sendall(struct.pack('>BBHHBB', 4, 1 if last else 0, len(chunk) + 8, 0, (n + 1) % 256, 0) + chunk)

    def handle(self):
        self.packet_size, session, transaction = 4096, None, 0
        while True:
            kind, d, reset = self.receive()
            if kind is None:
                break
            if reset and session:
                if session.conn.in_transaction:
                    session.conn.execute('ROLLBACK')
                if session.current != session.login_database:
                    session.use(session.login_database)
            if kind == 0x12:
                # SqlClient refuses a server older than 2005 (major 9) here; --major 8 shows only in @@MICROSOFTVERSION.
                options = [(0, struct.pack('>BBHH', max(ARGS.major, 9), 0, 0, 0)), (1, b'\x02'), (2, b'\x00'), (4, b'\x00')]
                table, offset, data = b'', 5 * len(options) + 1, b''
                for token, value in options:
                    table += struct.pack('>BHH', token, offset + len(data), len(value))
                    data += value
                self.send(table + b'\xFF' + data)
            elif kind == 0x10:
                self.packet_size = struct.unpack_from('<I', d, 8)[0] or 4096
                offset, length = struct.unpack_from('<HH', d, 68)
                database = d[offset:offset + 2 * length].decode('utf-16-le') or 'master'
                try:
                    session = Session(database)
                except SqlError:
                    self.send(error_token(SqlError(4060, 'Cannot open database "%s" requested by the login. '
                                                         'The login failed.' % database)) + done(DONE, 2))
                    break
                name = 'Microsoft SQL Server stand-in'
                ack = bytes([1]) + bytes([0x74, 0, 0, 4]) + bvarchar(name) + bytes([max(ARGS.major, 9), 0, 0, 0])
                size = str(self.packet_size)
                self.send(bytes([0xAD]) + struct.pack('<H', len(ack)) + ack
                          + envchange(1, bvarchar(session.current), bvarchar('master'))
                          + envchange(7, bytes([5]) + COLLATION, b'\x00')
                          + envchange(4, bvarchar(size), bvarchar(size)) + done(DONE, 0))
            elif kind == 0x01:
                self.send(session.batch(d[struct.unpack_from('<I', d)[0]:].decode('utf-16-le'), {}))
            elif kind == 0x03:
                pos = struct.unpack_from('<I', d)[0]
                length = struct.unpack_from('<H', d, pos)[0]
                if length == 0xFFFF:
                    name, pos = {10: 'sp_executesql'}.get(struct.unpack_from('<H', d, pos + 2)[0], '?'), pos + 4
                else:
                    name, pos = d[pos + 2:pos + 2 + 2 * length].decode('utf-16-le'), pos + 2 + 2 * length
                try:
                    self.send(session.procedure(name, rpc_parameters(d, pos + 2)))
                except SqlError as e:
                    self.send(error_token(e) + done(DONEPROC, 2))
            elif kind == 0x0E:
                request = struct.unpack_from('<H', d, struct.unpack_from('<I', d)[0])[0]
                if request == 5:
                    session.conn.execute('BEGIN')
                    transaction += 1
                    self.send(envchange(8, bytes([8]) + struct.pack('<Q', transaction), b'\x00') + done(DONE, 0))
                else:
                    if session.conn.in_transaction:
                        session.conn.execute('COMMIT' if request == 7 else 'ROLLBACK')
                    self.send(envchange(9 if request == 7 else 10, b'\x00', bytes([8]) + struct.pack('<Q', transaction))
                              + done(DONE, 0))
            elif kind == 0x06:
                self.send(done(DONE, 0x20))


def main():
    global ARGS
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument('--port', type=int, default=14330)
    parser.add_argument('--data', required=True)
    parser.add_argument('--major', type=int, default=15)
    ARGS = parser.parse_args()
    os.makedirs(ARGS.data, exist_ok=True)
    init_database('master')
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    with socketserver.ThreadingTCPServer(('127.0.0.1', ARGS.port), Handler) as server:
        server.serve_forever()


if __name__ == '__main__':
    main()
