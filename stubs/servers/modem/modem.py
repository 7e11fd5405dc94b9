#!/usr/bin/env python3
"""Stand-in for the GSM phone that 015's phone app drives over a serial line with AT commands. It sits
on a pseudo-terminal: the app opens the terminal's other end as its COM port (PRONTO_COM1=<path>, the
serial-port setting of 017's SerialPort). It echoes each command and answers as a phone does:

  ATZ ATV1 ATE0/1 AT+CMGF AT+CLIP AT+CNMI AT+CMUT AT+CGDCONT AT   -> OK
  AT+CSQ / AT+CBC                 -> +CSQ: 21,99 / +CBC: 0,85
  AT+CPMS=? / AT+CPMS? / AT+CPMS="SM"|"ME"|"MT"
                                  -> the message stores (one store of 30 cells, reachable by all three names)
  AT+CMGL=<stat> / AT+CMGR=<i>    -> the stored messages as SMS-DELIVER PDUs (a read message becomes "read")
  AT+CMGS=<n>, then the PDU and Ctrl-Z
                                  -> "> ", then +CMGS: <ref>; the PDU is decoded and kept
  AT+CMGD=<i>                     -> the cell is emptied
  ATD<number>; ATA ATH AT+CHUP    -> the call is placed, answered, ended
  AT+CCLK?                        -> the time

Lines on standard input tell it what happens on the phone's side:
  ring <number>                   -> RING and +CLIP: "<number>",145,,,,0 (the call rings until ATA or ATH)
  sms <number> <text>             -> the message is stored (7-bit, or UCS-2 when the text needs it; parts
                                     of a concatenated SMS when it is long) and announced: +CMTI: "SM",<i>
  store <number> <text>           -> the same, without the announcement (a message received earlier)
  state                           -> prints "call <idle|ringing|active> [<number>]", one line
                                     "stored <i> <stat> <number> <text>" per cell and one line
                                     "sent <number> <parts> <text>" per message it was sent (texts as JSON
                                     strings), then "end"

    python3 modem.py [--log]        (prints "modem <pty path>" first; --log copies the line to stderr)
"""
import datetime
import json
import os
import select
import sys
import tty

CELLS = 30
SMSC = '491710760000'
# GSM 03.38 default alphabet (index = code) and its extension table behind ESC (27)
GSM = ('@£$¥èéùìòÇ\nØø\rÅåΔ_ΦΓΛΩΠΨΣΘΞ\x1bÆæßÉ !"#¤%&\'()*+,-./0123456789:;<=>?'
       '¡ABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÑÜ§¿abcdefghijklmnopqrstuvwxyzäöñüà')
GSM_EXT = {0x0A: '\f', 0x14: '^', 0x28: '{', 0x29: '}', 0x2F: '\\', 0x3C: '[', 0x3D: '~', 0x3E: ']',
           0x40: '|', 0x65: '€'}


def semi_octets(digits):
    if len(digits) % 2:
        digits += 'F'
    return ''.join(digits[i + 1] + digits[i] for i in range(0, len(digits), 2))


def address(number):
    digits = number.lstrip('+')
    return '%02X%s%s' % (len(digits), '91' if number.startswith('+') else '81', semi_octets(digits))


def to_gsm(text):
    """Septets of the text, or None when a character is not in the GSM alphabet."""
    out = []
    ext = {c: k for k, c in GSM_EXT.items()}
    for c in text:
        if c in ext:
            out += [27, ext[c]]
        elif c in GSM and c != '\x1b':
            out.append(GSM.index(c))
        else:
            return None
    return out


def pack(septets, fill):
    bits = fill
    data = bytearray((len(septets) * 7 + fill + 7) // 8)
    for s in septets:
        data[bits // 8] |= (s << (bits % 8)) & 0xFF
        if bits % 8 > 1:
            data[bits // 8 + 1] |= s >> (8 - bits % 8)
        bits += 7
    return bytes(data)


def unpack(data, fill, count):
    value = int.from_bytes(data, 'little')
    return [(value >> (fill + 7 * i)) & 0x7F for i in range(count)]


def from_gsm(septets):
    text, i = '', 0
    while i < len(septets):
        if septets[i] == 27 and i + 1 < len(septets):
            i += 1
            text += GSM_EXT.get(septets[i], ' ')
        else:
            text += GSM[septets[i]]
        i += 1
    return text


def deliver_pdus(number, text, ref):
    """SMS-DELIVER PDUs (with SMSC) of the text: one, or the parts of a concatenated SMS."""
    septets = to_gsm(text)
    if septets is not None:
        units, single, part = septets, 160, 153
    else:
        units, single, part = text.encode('utf-16-be'), 140, 134
    chunks = [units] if len(units) <= single else [units[i:i + part] for i in range(0, len(units), part)]
    stamp = datetime.datetime.now().strftime('%y%m%d%H%M%S')
    pdus = []
    for n, chunk in enumerate(chunks, 1):
        udh = bytes([5, 0, 3, ref & 0xFF, len(chunks), n]) if len(chunks) > 1 else b''
        if septets is not None:
            header = (len(udh) * 8 + 6) // 7         # septets the header takes, with its fill bits
            ud, udl, dcs = udh + pack(chunk, header * 7 - len(udh) * 8), header + len(chunk), 0
        else:
            ud, udl, dcs = udh + bytes(chunk), len(udh) + len(chunk), 8
        tpdu = '%02X%s00%02X%s%02X%s' % (0x44 if udh else 0x04, address(number), dcs,
                                            semi_octets(stamp + '00'), udl, ud.hex().upper())
        pdus.append(tpdu)
    return pdus


def decode_submit(pdu):
    """Number, (reference, parts, part) and text of an SMS-SUBMIT PDU with its SMSC field."""
    b = bytes.fromhex(pdu)
    p = 1 + b[0]
    first = b[p]
    p += 2                                          # first octet, message reference
    digits = b[p]
    kind = b[p + 1]
    number = semi_octets(b[p + 2:p + 2 + (digits + 1) // 2].hex().upper())[:digits]
    if kind & 0x70 == 0x10:
        number = '+' + number
    p += 2 + (digits + 1) // 2 + 1                  # address, protocol identifier
    dcs = b[p]
    p += 1 + {0: 0, 2: 1}.get((first >> 3) & 3, 7)  # validity period
    udl = b[p]
    ud = b[p + 1:]
    concat, hlen = None, 0
    if first & 0x40:
        hlen = ud[0] + 1
        i = 1
        while i < hlen:
            if ud[i] == 0:
                concat = (ud[i + 2], ud[i + 3], ud[i + 4])
            elif ud[i] == 8:
                concat = (ud[i + 2] * 256 + ud[i + 3], ud[i + 4], ud[i + 5])
            i += 2 + ud[i + 1]
    coding = (dcs >> 2) & 3 if dcs & 0xC0 == 0 else 0
    if coding == 2:
        text = ud[hlen:udl].decode('utf-16-be')
    elif coding == 1:
        text = ud[hlen:udl].decode('latin-1')
    else:
        skip = (hlen * 8 + 6) // 7
        text = from_gsm(unpack(ud, skip * 7, udl - skip))
    return number, concat, text


class Modem:
    def __init__(self, fd, log):
        self.fd, self.log = fd, log
        self.echo, self.store_name = True, 'SM'
        self.cells = [None] * CELLS                 # [status, number, text, pdu]
        self.sent = []                              # (number, concat, text) per PDU received
        self.call, self.caller = 'idle', ''
        self.ref = 0
        self.buf = b''
        self.prompt = None                          # length announced by AT+CMGS while "> " waits

    def write(self, text):
        os.write(self.fd, text.encode('latin-1'))

    def ok(self, lines=()):
        self.write(('\r\n%s\r\n' % '\r\n'.join(lines) if lines else '') + '\r\nOK\r\n')

    def receive(self, data):
        self.buf += data
        while True:
            if self.prompt is not None:
                end = min((i for i in (self.buf.find(b'\x1a'), self.buf.find(b'\x1b')) if i >= 0), default=-1)
                if end < 0:
                    return
                pdu, stop, self.buf = self.buf[:end].decode('latin-1').strip(), self.buf[end], self.buf[end + 1:]
                if self.echo:
                    self.write(pdu)
                if stop == 0x1a:
                    self.submit(pdu)
                self.prompt = None
                continue
            end = self.buf.find(b'\r')
            if end < 0:
                return
            line, self.buf = self.buf[:end].decode('latin-1').strip('\n'), self.buf[end + 1:]
            if self.log:
                print('modem: <' + line, file=sys.stderr, flush=True)
            if self.echo:
                self.write(line + '\r')
            if line.strip():
                self.command(line.strip())

    def submit(self, pdu):
        try:
            number, concat, text = decode_submit(pdu)
            assert len(pdu) // 2 - 1 - int(pdu[:2], 16) == self.prompt
        except Exception:
            self.write('\r\n+CMS ERROR: 304\r\n')
            return
        self.sent.append((number, concat, text))
        self.ref = (self.ref + 1) % 256
        self.ok(['+CMGS: %d' % self.ref])

    def used(self):
        return sum(1 for c in self.cells if c)

    def listing(self, i):
        status, _, _, pdu = self.cells[i]
        if status == 0:
            self.cells[i][0] = 1
        return status, pdu

    def command(self, line):
        cmd = line.upper()
        if cmd in ('ATZ', 'ATE1', 'ATE0'):
            self.echo = cmd != 'ATE0'
            self.ok()
        elif cmd.startswith(('ATV', 'AT+CMGF', 'AT+CLIP', 'AT+CNMI', 'AT+CMUT', 'AT+CGDCONT', 'AT+CGQREQ')) or cmd == 'AT':
            self.ok()
        elif cmd == 'AT+CSQ':
            self.ok(['+CSQ: 21,99'])
        elif cmd == 'AT+CBC':
            self.ok(['+CBC: 0,85'])
        elif cmd == 'AT+CPMS=?':
            self.ok(['+CPMS: ("SM","ME","MT"),("SM","ME","MT"),("SM","ME","MT")'])
        elif cmd == 'AT+CPMS?':
            self.ok(['+CPMS: ' + ','.join(['"%s",%d,%d' % (self.store_name, self.used(), CELLS)] * 3)])
        elif cmd.startswith('AT+CPMS='):
            name = cmd[8:].split(',')[0].strip('"')
            if name not in ('SM', 'ME', 'MT'):
                self.write('\r\n+CMS ERROR: 302\r\n')
                return
            self.store_name = name
            self.ok(['+CPMS: ' + ','.join(['%d,%d' % (self.used(), CELLS)] * 3)])
        elif cmd.startswith('AT+CMGL='):
            wanted = int(cmd[8:])
            lines = []
            for i, cell in enumerate(self.cells):
                if cell and wanted in (4, cell[0]):
                    status, pdu = self.listing(i)
                    lines.append('+CMGL: %d,%d,,%d\r\n%s' % (i + 1, status, len(pdu) // 2 - 1 - int(pdu[:2], 16), pdu))
            self.ok(lines)
        elif cmd.startswith('AT+CMGR='):
            i = int(cmd[8:]) - 1
            if not 0 <= i < CELLS or not self.cells[i]:
                self.write('\r\n+CMS ERROR: 321\r\n')
                return
            status, pdu = self.listing(i)
            self.ok(['+CMGR: %d,,%d\r\n%s' % (status, len(pdu) // 2 - 1 - int(pdu[:2], 16), pdu)])
        elif cmd.startswith('AT+CMGS='):
            self.prompt = int(cmd[8:])
            self.write('\r\n> ')
        elif cmd.startswith('AT+CMGD='):
            i = int(cmd[8:].split(',')[0]) - 1
            if not 0 <= i < CELLS:
                self.write('\r\n+CMS ERROR: 321\r\n')
                return
            self.cells[i] = None
            self.ok()
        elif cmd.startswith('ATD') and cmd.endswith(';'):
            self.call, self.caller = 'active', line[3:-1]
            self.ok()
        elif cmd == 'ATA':
            if self.call != 'ringing':
                self.write('\r\nNO CARRIER\r\n')
                return
            self.call = 'active'
            self.ok()
        elif cmd in ('ATH', 'AT+CHUP'):
            self.call, self.caller = 'idle', ''
            self.ok()
        elif cmd == 'AT+CCLK?':
            self.ok([datetime.datetime.now().strftime('+CCLK: "%y/%m/%d,%H:%M:%S+00"')])
        else:
            self.write('\r\nERROR\r\n')

    def store(self, number, text):
        self.ref = (self.ref + 1) % 256
        cells = []
        for pdu in deliver_pdus(number, text, self.ref):
            i = self.cells.index(None)
            self.cells[i] = [0, number, text, '%02X91%s%s' % (len(SMSC) // 2 + 1, semi_octets(SMSC), pdu)]
            cells.append(i + 1)
        return cells

    def control(self, line):
        word, _, rest = line.strip().partition(' ')
        if word == 'ring':
            self.call, self.caller = 'ringing', rest
            self.write('\r\nRING\r\n\r\n+CLIP: "%s",%d,,,,0\r\n' % (rest, 145 if rest.startswith('+') else 129))
        elif word in ('sms', 'store'):
            number, _, text = rest.partition(' ')
            for cell in self.store(number, text):
                if word == 'sms':
                    self.write('\r\n+CMTI: "SM",%d\r\n' % cell)
        elif word == 'state':
            print(('call %s %s' % (self.call, self.caller)).strip())
            for i, cell in enumerate(self.cells):
                if cell:
                    print('stored %d %d %s %s' % (i + 1, cell[0], cell[1], json.dumps(cell[2])))
            messages = {}
            for number, concat, text in self.sent:
                key = (number, concat[0]) if concat else (number, len(messages), None)
                messages.setdefault(key, []).append((concat[2] if concat else 1, text))
            for key, parts in messages.items():
                print('sent %s %d %s' % (key[0], len(parts), json.dumps(''.join(t for _, t in sorted(parts)))))
            print('end', flush=True)


def main():
    master, slave = os.openpty()
    tty.setraw(slave)                               # kept open, so the line stays raw between the app's opens
    modem = Modem(master, '--log' in sys.argv)
    print('modem ' + os.ttyname(slave), flush=True)
    stdin, pending = sys.stdin.fileno(), b''
    watched = [master, stdin]
    while True:
        ready, _, _ = select.select(watched, [], [])
        if master in ready:
            modem.receive(os.read(master, 4096))
        if stdin in ready:
            data = os.read(stdin, 4096)
            if not data:
                watched.remove(stdin)               # no more orders: the phone goes on answering
            pending += data
            while b'\n' in pending:
                line, pending = pending.split(b'\n', 1)
                modem.control(line.decode('utf-8'))

if __name__ == '__main__':
    main()
