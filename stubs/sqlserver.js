// Stand-in for SQL Server: a small TDS 7.4 server on localhost:1433 that hands every statement
// to SQLite (node-sqlite3-wasm) and keeps the rows in stubs/geocoding.db. It covers only what the
// program's System.Data.SqlClient calls need: PRELOGIN without TLS, any LOGIN7, SQLBatch, and
// RPC sp_executesql with NVARCHAR, VARCHAR and INT parameters. It has no users.
const net = require('net');
const fs = require('fs');
const path = require('path');
const { Database } = require('node-sqlite3-wasm');

const db = new Database(path.join(__dirname, 'geocoding.db'));
db.function('GetDate', () => new Date(Date.now() - new Date().getTimezoneOffset() * 60000).toISOString().replace('T', ' ').slice(0, 23));
if (!db.get("SELECT name FROM sqlite_master WHERE type='table' AND name='tbl_GeoAddresses'"))
  db.exec(fs.readFileSync(path.join(__dirname, '../ProviderGeoCodingScheduledTask/tbl_GeoAddresses.sql'), 'utf8'));

const PACKET_SIZE = 4096;
const COLLATION = Buffer.from([0x09, 0x04, 0xd0, 0x00, 0x34]); // Latin1_General, code page 1252
const u8 = (n) => Buffer.from([n]);
const u16 = (n) => { const b = Buffer.alloc(2); b.writeUInt16LE(n); return b; };
const u32 = (n) => { const b = Buffer.alloc(4); b.writeUInt32LE(n); return b; };
const ucs2 = (s) => Buffer.from(s, 'ucs2');
const bVarchar = (s) => Buffer.concat([u8(s.length), ucs2(s)]);
const token = (type, body) => Buffer.concat([u8(type), u16(body.length), body]);
const envChange = (type, value, old) => token(0xe3, Buffer.concat([u8(type), value, old]));
const done = (status, curCmd, count) => {
  const b = Buffer.alloc(13);
  b[0] = 0xfd; b.writeUInt16LE(status, 1); b.writeUInt16LE(curCmd, 3); b.writeBigUInt64LE(BigInt(count), 5);
  return b;
};

function send(socket, payload) {
  const size = PACKET_SIZE - 8;
  for (let at = 0, id = 1; ; at += size, id++) {
    const part = payload.subarray(at, at + size);
    const last = at + size >= payload.length;
    const header = Buffer.from([0x04, last ? 1 : 0, 0, 0, 0, 0, id & 0xff, 0]);
    header.writeUInt16BE(part.length + 8, 2);
    socket.write(Buffer.concat([header, part]));
    if (last) break;
  }
}

function prelogin() {
  const options = [[0, Buffer.from([15, 0, 0x07, 0xd0, 0, 0])], [1, u8(2)], [2, u8(0)], [4, u8(0)]];
  let offset = options.length * 5 + 1;
  const heads = options.map(([type, data]) => {
    const h = Buffer.from([type, 0, 0, 0, 0]);
    h.writeUInt16BE(offset, 1); h.writeUInt16BE(data.length, 3); offset += data.length;
    return h;
  });
  return Buffer.concat([...heads, u8(0xff), ...options.map((o) => o[1])]);
}

function login() {
  const name = bVarchar('SQLite');
  const ack = Buffer.concat([u8(1), Buffer.from([0x74, 0, 0, 4]), name, Buffer.from([15, 0, 0, 0])]);
  return Buffer.concat([
    envChange(1, bVarchar('GeoCoding'), bVarchar('master')),
    envChange(7, Buffer.concat([u8(5), COLLATION]), u8(0)),
    envChange(4, bVarchar(String(PACKET_SIZE)), bVarchar(String(PACKET_SIZE))),
    token(0xad, ack),
    done(0, 0, 0),
  ]);
}

// Reads the RPC sp_executesql request: the statement, the declarations, then the typed values.
function readRpc(msg) {
  let at = msg.readUInt32LE(0);
  at += msg.readUInt16LE(at) === 0xffff ? 4 : 2 + msg.readUInt16LE(at) * 2;
  at += 2;
  const params = [];
  while (at < msg.length) {
    const name = msg.toString('ucs2', at + 1, at + 1 + msg[at] * 2);
    at += 1 + msg[at] * 2 + 1;
    const type = msg[at];
    let value;
    if (type === 0x26) {
      const len = msg[at + 2];
      value = len === 0 ? null : msg.readIntLE(at + 3, len);
      at += 3 + len;
    } else if (type === 0xe7 || type === 0xa7) {
      const len = msg.readUInt16LE(at + 8);
      value = len === 0xffff ? null : msg.toString(type === 0xe7 ? 'ucs2' : 'latin1', at + 10, at + 10 + len);
      at += 10 + (len === 0xffff ? 0 : len);
    } else {
      throw new Error(`parameter type 0x${type.toString(16)} is not supported`);
    }
    params.push([name, value]);
  }
  const [[, sql], , ...values] = params;
  // SQL Server accepts a declared parameter that the statement leaves unused; SQLite refuses to bind it.
  return { sql, values: Object.fromEntries(values.filter(([name]) => sql.includes(name))) };
}

function execute(sql, values) {
  const stmt = db.prepare(sql);
  try {
    const columns = stmt._getColumnNames();
    if (columns.length === 0) return done(0x10, 0xc5, stmt.run(values).changes);
    const rows = stmt.all(values).map((row) => columns.map((c) => row[c]));
    const isInt = columns.map((c, i) => rows.some((r) => r[i] !== null) &&
      rows.every((r) => r[i] === null || (Number.isInteger(r[i]) && Math.abs(r[i]) < 2 ** 31)));
    const meta = columns.map((c, i) => Buffer.concat([u32(0), u16(1),
      isInt[i] ? Buffer.from([0x26, 4]) : Buffer.concat([u8(0xe7), u16(8000), COLLATION]), bVarchar(c)]));
    const data = rows.map((r) => Buffer.concat([u8(0xd1), ...r.map((v, i) => {
      if (v === null) return isInt[i] ? u8(0) : u16(0xffff);
      if (isInt[i]) return Buffer.concat([u8(4), u32(v >>> 0)]);
      const text = ucs2(String(v));
      return Buffer.concat([u16(text.length), text]);
    })]));
    return Buffer.concat([u8(0x81), u16(columns.length), ...meta, ...data, done(0x10, 0xc1, rows.length)]);
  } finally {
    stmt.finalize();
  }
}

function error(message) {
  const body = Buffer.concat([u32(50000), u8(1), u8(16), u16(message.length), ucs2(message),
    bVarchar('SQLite'), bVarchar(''), u32(1)]);
  return Buffer.concat([token(0xaa, body), done(0x02, 0, 0)]);
}

function handle(socket, type, msg) {
  if (type === 0x12) return send(socket, prelogin());
  if (type === 0x10) return send(socket, login());
  try {
    if (type === 0x01) return send(socket, execute(msg.toString('ucs2', msg.readUInt32LE(0))));
    if (type === 0x03) { const { sql, values } = readRpc(msg); return send(socket, execute(sql, values)); }
    throw new Error(`request type 0x${type.toString(16)} is not supported`);
  } catch (e) {
    send(socket, error(e.message));
  }
}

function serve(socket) {
  let input = Buffer.alloc(0);
  let parts = [];
  socket.on('data', (chunk) => {
    input = Buffer.concat([input, chunk]);
    while (input.length >= 8 && input.length >= input.readUInt16BE(2)) {
      const length = input.readUInt16BE(2);
      parts.push(input.subarray(8, length));
      if (input[1] & 1) { handle(socket, input[0], Buffer.concat(parts)); parts = []; }
      input = input.subarray(length);
    }
  });
  socket.on('error', () => {});
}

for (const host of ['127.0.0.1', '::1']) net.createServer(serve).listen(1433, host);
console.log('SQL Server stand-in listening on localhost:1433');
