#!/usr/bin/env python3
"""Stand-in for the PC side of the remote screen reader (014), the screen-reader server that the
notetaker connects to over TCP. It listens on 127.0.0.1 and speaks the notetaker's framing:
    1B | command int32 LE | length int32 LE | payload   (every 1B of the payload doubled;
                                                          the length counts the doubled bytes)
with the channels 1 control, 2 speech, 3 braille (the Evvelio braille display protocol) and
5 keyboard. It answers the speech parameter request with volume, rate and pitch (each as current
voice, voice ID, value), sends what it is given on its input, and prints what it receives, one line
each.

    python3 rsr_peer.py [port]        (default 10800; prints "listening <port>" when ready)

Input lines:
    say <id> <text>           speak the text (string id <id>)
    shutup                    stop speaking
    params <vol> <rate> <pitch>   the answer to the next parameter request (default 80 0 0)
    braille on                switch the braille protocol on (1B 15 01): the notetaker tells its
                              identity, cell count and serial number
    dots <hex> ...            show these dots (one byte a cell, bit 0 = dot 1)
    auth ask|ok|fail          ask for the password / report success / report failure
    close                     end the connection
Output lines: listening, connected, disconnected, password <text>, control <code>,
speech params, speech end <id>, word marker <id> <pos>, braille id <text>, braille cells <n>,
braille serial <hex>, braille keys <n>, display keys <n>, joystick <n>, routing <n>,
scan code <hex>, key <vk> <type>.
"""
import socket
import struct
import sys
import threading

ESC = 0x1B
CONTROL, SPEECH, BRAILLE, KEYBOARD = 1, 2, 3, 5

lock = threading.Lock()
conn = None
params = [80, 0, 0]


def say(line):
    with lock:
        print(line, flush=True)


def ints(*values):
    return b''.join(struct.pack('<i', v) for v in values)


def send(cmd, payload):
    data = payload.replace(b'\x1b', b'\x1b\x1b')
    frame = bytes([ESC]) + struct.pack('<ii', cmd, len(data)) + data
    c = conn
    if c is not None and data:
        c.sendall(frame)


def evvelio(cmd, data=b''):
    """A packet of the braille display protocol: ESC, command, data with ESC doubled."""
    return bytes([ESC, cmd]) + data.replace(b'\x1b', b'\x1b\x1b')


# the braille display protocol's packets that the notetaker sends: command -> (data length, name)
BRAILLE_PACKETS = {0x84: (16, 'braille id'), 0x01: (1, 'braille cells'), 0x8A: (8, 'braille serial'),
                   0x33: (2, 'braille keys'), 0x24: (1, 'display keys'), 0x34: (1, 'joystick'),
                   0x27: (1, 'routing'), 0x05: (1, 'protocol version')}


class BrailleReader:
    """Reads the notetaker's braille packets, which may be split over frames."""

    def __init__(self):
        self.buf = b''

    def feed(self, data):
        self.buf += data
        while True:
            start = self.buf.find(bytes([ESC]))
            if start < 0 or len(self.buf) < start + 2:
                self.buf = self.buf[max(start, 0):] if start >= 0 else b''
                return
            cmd = self.buf[start + 1]
            size, name = BRAILLE_PACKETS.get(cmd, (0, 'braille %02x' % cmd))
            data, i = b'', start + 2
            while len(data) < size and i < len(self.buf):
                if self.buf[i] == ESC:
                    if i + 1 >= len(self.buf):
                        break
                    i += 1
                data += self.buf[i:i + 1]
                i += 1
            if len(data) < size:
                self.buf = self.buf[start:]
                return
            self.buf = self.buf[i:]
            if cmd == 0x84:
                say('%s %s' % (name, data.decode('ascii', 'replace').rstrip()))
            elif cmd == 0x8A:
                say('%s %s' % (name, data.hex()))
            elif cmd == 0x33:
                say('%s %d' % (name, data[0] << 8 | data[1]))
            elif size:
                say('%s %d' % (name, data[0]))
            else:
                say(name)


def received(cmd, payload, braille):
    code = struct.unpack_from('<i', payload)[0] if len(payload) >= 4 else None
    if cmd == CONTROL:
        if code == 3:
            say('password ' + payload[4:].decode('utf-16-le'))
        else:
            say('control %s' % code)
    elif cmd == SPEECH:
        if code == 4:
            say('speech params')
            send(SPEECH, ints(3, 0, 0, params[0]))
            send(SPEECH, ints(5, 0, 0, params[1]))
            send(SPEECH, ints(7, 0, 0, params[2]))
        elif code == 1:
            say('speech end %d' % struct.unpack_from('<i', payload, 8))
        elif code == 3:
            say('word marker %d %d' % (struct.unpack_from('<i', payload, 4)[0], struct.unpack_from('<i', payload, 12)[0]))
    elif cmd == BRAILLE:
        braille.feed(payload)
    elif cmd == KEYBOARD:
        if len(payload) == 4:
            say('scan code %02x' % code)
        else:
            say('key %d %d' % struct.unpack_from('<ii', payload))


def serve(c):
    """Reads frames: the header by position, then the payload with its doubled ESCs undone."""
    braille = BrailleReader()
    buf = b''
    while True:
        data = c.recv(4096)
        if not data:
            return
        buf += data
        while len(buf) >= 9:
            if buf[0] != ESC:
                buf = buf[1:]
                continue
            cmd, size = struct.unpack_from('<ii', buf, 1)
            if len(buf) < 9 + size:
                break
            received(cmd, buf[9:9 + size].replace(b'\x1b\x1b', b'\x1b'), braille)
            buf = buf[9 + size:]


def listen(server):
    global conn
    while True:
        c, _ = server.accept()
        conn = c
        say('connected')
        try:
            serve(c)
        except OSError:
            pass
        conn = None
        c.close()
        say('disconnected')


def command(line):
    global conn
    word, _, rest = line.strip().partition(' ')
    if word == 'say':
        sid, _, text = rest.partition(' ')
        send(SPEECH, ints(2, 0, int(sid), len(text)) + text.encode('utf-16-le'))
    elif word == 'shutup':
        send(SPEECH, ints(1, 0, 0))
    elif word == 'params':
        params[:] = [int(v) for v in rest.split()]
    elif word == 'braille':
        send(BRAILLE, evvelio(0x15, b'\x01'))
    elif word == 'dots':
        send(BRAILLE, evvelio(0x01, bytes.fromhex(rest)))
    elif word == 'auth':
        send(CONTROL, ints({'ok': 1, 'fail': 2, 'ask': 3}[rest]))
    elif word == 'close' and conn is not None:
        c, conn = conn, None
        c.shutdown(socket.SHUT_RDWR)


def main():
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 10800
    server = socket.socket()
    server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    server.bind(('127.0.0.1', port))
    server.listen(1)
    threading.Thread(target=listen, args=(server,), daemon=True).start()
    say('listening %d' % port)
    for line in sys.stdin:
        command(line)


if __name__ == '__main__':
    main()
