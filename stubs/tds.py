#!/usr/bin/python3
# Stand-in for SQL Server: speaks the TDS that the plug-in's calls need, hands each statement to MariaDB.
import socketserver, struct, sys, pymysql
P, U = struct.pack, struct.unpack_from
COLL = bytes.fromhex('0904d00034')  # cp1252

def bv(s): return P('<B', len(s)) + s.encode('utf-16le')

def done(status=0, n=0): return P('<BHHQ', 0xFD, status, 0, n)

def typeinfo(f):  # MariaDB column -> TDS type info
    if f.type_code in (1, 2, 3, 9, 13): return b'\x26\x04'
    return b'\xa5\xff\xff' if f.type_code > 248 and f.charsetnr == 63 else b'\xe7\xff\xff' + COLL

def value(ti, v):
    if ti[0] == 0x26: return b'\0' if v is None else P('<Bi', 4, v)
    if v is None: return b'\xff' * 8
    if not isinstance(v, bytes): v = str(v).encode('utf-16le')
    return P('<Q', len(v)) + (P('<I', len(v)) + v if v else b'') + bytes(4)  # PLP

def params(b, i):  # RPC parameters: (name, status, type info, value)
    out = []
    while i < len(b):
        name, i = b[i + 1:i + 1 + 2 * b[i]].decode('utf-16le'), i + 1 + 2 * b[i]
        if b[i + 1] == 0x26:  # INTN
            ti, n, j = b[i + 1:i + 3], b[i + 3], i + 4
            v = int.from_bytes(b[j:j + n], 'little', signed=True)
        else:  # BIGVARCHAR, NVARCHAR: 2-byte max length, collation
            ti, n, j = b[i + 1:i + 9], U('<H', b, i + 9)[0], i + 11
            v = b[j:j + n].decode('cp1252' if ti[0] == 0xA7 else 'utf-16le')
        out.append((name, b[i], ti, v))
        i = j + n
    return out

class Handler(socketserver.StreamRequestHandler):
    def handle(self):
        while True:
            data, status = b'', 0
            while not status & 1:
                h = self.rfile.read(8)
                if len(h) < 8: return
                t, status, n = U('>BBH', h)
                data += self.rfile.read(n - 8)
            out = b'\xff' if t == 0x12 else self.answer(t, data)  # PRELOGIN: no options
            for k in range(0, len(out), 4088):
                part = out[k:k + 4088]
                self.wfile.write(P('>BBHHBB', 4, k + 4088 >= len(out), len(part) + 8, 0, 1, 0) + part)

    def answer(self, t, b):
        try:
            if t == 0x10: return self.login(b)
            c = self.db.cursor()
            return self.rpc(c, b) if t == 3 else self.results(c, b[U('<I', b)[0]:].decode('utf-16le')) + done()
        except pymysql.Error as e:
            m = str(e.args[-1])
            body = P('<iBBH', e.args[0], 1, 16, len(m)) + m.encode('utf-16le') + bv('stub') + bv('') + bytes(4)
            return P('<BH', 0xAA, len(body)) + body + done(2)

    def login(self, b):
        def field(o, f=int): return bytes(map(f, b[U('<H', b, o)[0]:][:2 * U('<H', b, o + 2)[0]])).decode('utf-16le')
        self.db = pymysql.connect(unix_socket=sys.argv[2], user=field(40), database=field(68), autocommit=True,
                                  password=field(44, lambda c: ((c ^ 0xA5) >> 4) | ((c ^ 0xA5) & 15) << 4))
        ack = b'\x01\x74\0\0\x04' + bv('stub') + bytes(4)
        return b'\xe3\x08\0\x07\x05' + COLL + b'\0\xad' + P('<H', len(ack)) + ack + done()

    def results(self, c, sql):
        c.execute(sql)
        out = b''
        while True:
            if c.description:
                tis = [typeinfo(f) for f in c._result.fields]
                out += P('<BH', 0x81, len(tis)) + b''.join(P('<IH', 0, 1) + ti + bv(f.name) for ti, f in zip(tis, c._result.fields))
                rows = c.fetchall()
                out += b''.join(b'\xd1' + b''.join(value(ti, v) for ti, v in zip(tis, r)) for r in rows) + done(0x11, len(rows))
            if not c.nextset(): return out

    def rpc(self, c, b):
        i = U('<I', b)[0]
        n = U('<H', b, i)[0]
        if n == 0xFFFF:  # sp_executesql: @stmt, @params, then the values
            ps = params(b, i + 6)
            for p in ps[2:]: c.execute('SET @%s = %%s' % p[0][1:], (p[3],))
            return self.results(c, ps[0][3]) + done()
        name, ps = b[i + 2:i + 2 + 2 * n].decode('utf-16le'), params(b, i + 4 + 2 * n)
        c.execute('SELECT PARAMETER_NAME FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE()'
                  ' AND SPECIFIC_NAME = %s ORDER BY ORDINAL_POSITION', (name,))
        names = [r[0] for r in c.fetchall()]
        given = {p[0][1:].lower(): p[3] for p in ps}
        c.execute('SET ' + ', '.join('@%s = %%s' % n for n in names), [given.get(n.lower()) for n in names])
        out = self.results(c, 'CALL %s(%s)' % (name, ', '.join('@' + n for n in names)))
        for k, p in enumerate(ps):
            if p[1] & 1:
                c.execute('SELECT @' + p[0][1:])
                out += P('<BH', 0xAC, k) + bv(p[0]) + P('<BIH', 1, 0, 0) + p[2] + value(p[2], c.fetchone()[0])
        return out + done()

socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer(('127.0.0.1', int(sys.argv[1])), Handler).serve_forever()
