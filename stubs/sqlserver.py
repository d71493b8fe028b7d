#!/usr/bin/env python3
"""Stand-in for SQL Server, which can't be had here. It speaks the part of TDS that
System.Data.SqlClient uses (PRELOGIN, LOGIN7, SQL batches, sp_executesql and stored procedure
calls) on 127.0.0.1 and keeps each database in SQLite, with the catalogue views the program reads.
A stored procedure's body is kept as SQLite SQL that names its parameters as @name.

    python3 stubs/sqlserver.py [--port N] [SCRIPT.sql ...]

Each script runs at start into the database named by its file's base name. With --port 0 the
system picks the port; the line printed at start names it."""
import argparse, os, re, signal, socketserver, sqlite3, struct, sys, threading

# SQL Server's own type ids, as systypes gives them.
TYPES = {'image': 34, 'text': 35, 'uniqueidentifier': 36, 'date': 40, 'time': 41, 'datetime2': 42,
         'tinyint': 48, 'smallint': 52, 'int': 56, 'smalldatetime': 58, 'real': 59, 'money': 60,
         'datetime': 61, 'float': 62, 'ntext': 99, 'bit': 104, 'decimal': 106, 'numeric': 108,
         'smallmoney': 122, 'bigint': 127, 'varbinary': 165, 'varchar': 167, 'binary': 173,
         'char': 175, 'nvarchar': 231, 'nchar': 239, 'xml': 241, 'sysname': 231}
# The types whose user type id differs from the system type id they share.
USER_TYPES = {'sysname': 256}
COLLATION = b'\x09\x04\xd0\x00\x34'  # Latin1_General_CI_AS
PACKET = 4096

databases = {}
databases_lock = threading.Lock()


class Database:
    def __init__(self, name):
        self.name = name
        self.lock = threading.Lock()
        self.sql = sqlite3.connect(':memory:', check_same_thread=False)
        self.sql.create_function('object_id', 1, self.object_id)
        self.sql.create_function('OBJECTPROPERTY', 2, self.object_property)
        self.procedures = {}
        self.sql.executescript('''
            create temp table sysobjects (name, id, xtype);
            create temp table syscolumns (id, name, colid, xtype, xusertype, prec, scale, isnullable);
            create temp table systypes (name, xtype, xusertype);
            create temp table syscomments (id, colid, text);''')
        self.sql.executemany('insert into systypes values (?, ?, ?)', [(n, x, USER_TYPES.get(n, x)) for n, x in TYPES.items()])

    def object_id(self, name):
        row = self.sql.execute("select rowid from sqlite_master where type = 'table' and name = ? collate nocase",
                               (name.split('.')[-1].strip('[]'),)).fetchone()
        return row and row[0]

    def object_property(self, id, prop):
        if prop.lower() == 'isusertable':
            return int(self.sql.execute("select count(*) from sqlite_master where type = 'table' and rowid = ?",
                                        (id,)).fetchone()[0])

    def refresh_catalogue(self):
        """Fills the catalogue from the tables as they stand, their declared types parsed."""
        tables = self.sql.execute("select rowid, name from sqlite_master where type = 'table'").fetchall()
        self.sql.execute('delete from sysobjects')
        self.sql.execute('delete from syscolumns')
        for id, table in tables:
            self.sql.execute("insert into sysobjects values (?, ?, 'U')", (table, id))
            for colid, name, declared, notnull, _, _ in self.sql.execute('select * from pragma_table_info(?)', (table,)).fetchall():
                m = re.match(r'\s*(\w*)\s*(?:\(\s*(-?\d+)\s*(?:,\s*(\d+)\s*)?\))?', declared)
                type = m.group(1).lower()
                self.sql.execute('insert into syscolumns values (?, ?, ?, ?, ?, ?, ?, ?)',
                                 (id, name, colid + 1, TYPES.get(type), USER_TYPES.get(type, TYPES.get(type)),
                                  *(g and int(g) for g in m.group(2, 3)), 0 if notnull else 1))

    def run(self, text, params=None):
        """Runs a script (no params) or one statement; gives the column names and rows it selects."""
        text = re.sub(r"\bN'", "'", text)
        text = re.sub(r'\bdbo\.', '', text, flags=re.I)
        text = re.sub(r'\(\s*max\s*\)', '(-1)', text, flags=re.I)
        with self.lock:
            self.refresh_catalogue()
            if params is None:
                for batch in re.split(r'^\s*go\s*$', text, flags=re.I | re.M):
                    procedure = re.match(r'\s*create\s+proc(?:edure)?\s+(\w+).*?\bas\b(.*)', batch, re.I | re.S)
                    if procedure:
                        self.procedures[procedure.group(1).lower()] = procedure.group(2)
                    else:
                        self.sql.executescript(batch)
                return None, []
            cursor = self.sql.execute(text, params)
            rows = cursor.fetchall()
            self.sql.commit()
            return cursor.description and [d[0] for d in cursor.description], rows


def database(name):
    with databases_lock:
        if name.lower() not in databases:
            databases[name.lower()] = Database(name)
        return databases[name.lower()]


def b_varchar(text):
    return bytes([len(text)]) + text.encode('utf-16-le')


def us_varchar(text):
    return struct.pack('<H', len(text)) + text.encode('utf-16-le')


def done(status=0, count=0):
    return b'\xfd' + struct.pack('<HHQ', status, 0xc1, count)


def token(kind, body):
    """A token whose body follows its two-byte length."""
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def error(message):
    body = struct.pack('<iBB', 50000, 1, 16) + us_varchar(message) + b_varchar('sqlserver.py') + b_varchar('') + struct.pack('<i', 1)
    return token(0xaa, body) + done(2)


def env_change(kind, new, old=b'\x00'):
    return token(0xe3, bytes([kind]) + new + old)


def result(names, rows):
    """COLMETADATA, ROW and DONE tokens: integers as bigint, NULL as NULL, all else as nvarchar."""
    if names is None:
        return done()
    ints = [all(isinstance(r[i], int) or r[i] is None for r in rows) for i in range(len(names))]
    out = b'\x81' + struct.pack('<H', len(names))
    for name, is_int in zip(names, ints):
        out += struct.pack('<IH', 0, 1) + (b'\x26\x08' if is_int else b'\xe7\x40\x1f' + COLLATION) + b_varchar(name)
    for row in rows:
        out += b'\xd1'
        for value, is_int in zip(row, ints):
            if value is None:
                out += b'\x00' if is_int else b'\xff\xff'
            elif is_int:
                out += b'\x08' + struct.pack('<q', value)
            else:
                data = str(value).encode('utf-16-le')
                out += struct.pack('<H', len(data)) + data
    return out + done(0x10, len(rows))


def rpc_params(data, procedures):
    """The statement and named values of an sp_executesql or stored procedure call."""
    pos = struct.unpack_from('<I', data)[0]
    length = struct.unpack_from('<H', data, pos)[0]
    procedure = data[pos + 2:pos + 2 + 2 * length].decode('utf-16-le') if length != 0xffff else None
    pos += 4 if length == 0xffff else 2 + 2 * length
    pos += 2
    values = []
    while pos < len(data):
        name = data[pos + 1:pos + 1 + 2 * data[pos]].decode('utf-16-le')
        pos += 2 + 2 * data[pos]
        kind = data[pos]
        if kind in (0xa7, 0xaf, 0xe7, 0xef):
            pos += 8
            size = struct.unpack_from('<H', data, pos)[0]
            value = None if size == 0xffff else data[pos + 2:pos + 2 + size].decode('utf-16-le' if kind in (0xe7, 0xef) else 'latin-1')
            pos += 2 + (0 if value is None else size)
        elif kind == 0x26:
            size = data[pos + 2]
            value = int.from_bytes(data[pos + 3:pos + 3 + size], 'little', signed=True) if size else None
            pos += 3 + size
        else:
            raise ValueError('parameter type 0x%02x is not supported' % kind)
        values.append((name, value))
    if procedure is None:  # sp_executesql, by its id: the statement, the declarations, the values
        statement, values = values[0][1], values[2:]
    elif procedure.lower() in procedures:
        statement = procedures[procedure.lower()]
    else:
        raise ValueError("Could not find stored procedure '%s'." % procedure)
    return statement, {name.lstrip('@'): value for name, value in values}


class Connection(socketserver.BaseRequestHandler):
    def receive(self):
        """One message, put together from its packets; None where the client has gone."""
        message = b''
        while True:
            header = self.input.read(8)
            if len(header) < 8:
                return None, None
            kind, status, length = struct.unpack('>BBH', header[:4])
            message += self.input.read(length - 8)
            if status & 1:
                return kind, message

    def send(self, data):
        size = PACKET - 8
        for i in range(0, max(len(data), 1), size):
            last = i + size >= len(data)
            self.request.sendall(struct.pack('>BBHHBB', 4, 1 if last else 0, len(data[i:i + size]) + 8, 0, 1, 0) + data[i:i + size])

    def handle(self):
        self.input = self.request.makefile('rb')
        db = None
        while True:
            kind, data = self.receive()
            if kind is None:
                return
            if kind == 0x12:  # PRELOGIN: version, no encryption, no instance
                self.send(b'\x00\x00\x10\x00\x06\x01\x00\x16\x00\x01\x02\x00\x17\x00\x01\xff'
                          b'\x0b\x00\x00\x00\x00\x00\x02\x00')
            elif kind == 0x10:  # LOGIN7: any login; the database from the login record
                offset, length = struct.unpack_from('<HH', data, 68)
                db = database(data[offset:offset + 2 * length].decode('utf-16-le') or 'master')
                ack = b'\x01\x74\x00\x00\x04' + b_varchar('sqlserver.py') + b'\x0b\x00\x00\x00'
                self.send(token(0xad, ack)
                          + env_change(1, b_varchar(db.name)) + env_change(7, b'\x05' + COLLATION) + done())
            elif kind in (0x01, 0x03):  # SQL batch, RPC
                try:
                    if kind == 0x01:
                        statement, params = data[struct.unpack_from('<I', data)[0]:].decode('utf-16-le'), {}
                    else:
                        statement, params = rpc_params(data, db.procedures)
                    self.send(result(*db.run(statement, params)))
                except Exception as e:
                    self.send(error(str(e)))
            elif kind == 0x06:  # attention
                self.send(done(0x20))


def main():
    parser = argparse.ArgumentParser(description='Stand-in for SQL Server on 127.0.0.1, kept in SQLite.')
    parser.add_argument('--port', type=int, default=1433)
    parser.add_argument('scripts', nargs='*')
    args = parser.parse_args()
    for script in args.scripts:
        with open(script, encoding='utf-8') as f:
            database(os.path.splitext(os.path.basename(script))[0]).run(f.read())
    socketserver.ThreadingTCPServer.daemon_threads = True
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    server = socketserver.ThreadingTCPServer(('127.0.0.1', args.port), Connection)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    print('listening on 127.0.0.1:%d' % server.server_address[1], flush=True)
    try:
        server.serve_forever()
    except (KeyboardInterrupt, SystemExit):
        pass


if __name__ == '__main__':
    main()
