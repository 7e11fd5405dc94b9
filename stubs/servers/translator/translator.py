#!/usr/bin/env python3
"""Stand-in for the translation SOAP service of 007 (ProntoServices/Translator, namespace
http://pronto.evvelio.com/), which cannot be had here. It takes the same document/literal wrapped calls
on 127.0.0.1 and answers from its input:
  GetProviders                                  -> one provider with the languages of its word list
  TranslateFromTo(deviceID, text, fromLang, toLang) and
  TranslateTo(deviceID, text, toLang)           -> the text translated word by word from the word list
                                                   (TranslateTo guesses the source language); a word
                                                   the list lacks stays as it is
An unknown language code gives a SOAP fault.

    python3 translator.py [port]        (default 10300; the path is /ProntoServices/Translator)
"""
import re
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

NS = 'http://pronto.evvelio.com/'
SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
PROVIDER = 'Word list'
LANGS = ['en', 'de', 'fr', 'es', 'it', 'zh-CHS']
# one row per word, in the order of LANGS
WORDS = [
    ('hello', 'hallo', 'bonjour', 'hola', 'ciao', '你好'),
    ('world', 'welt', 'monde', 'mundo', 'mondo', '世界'),
    ('good', 'gut', 'bon', 'bueno', 'buono', '好'),
    ('morning', 'morgen', 'matin', 'mañana', 'mattina', '早上'),
    ('day', 'tag', 'jour', 'día', 'giorno', '天'),
    ('night', 'nacht', 'nuit', 'noche', 'notte', '夜'),
    ('thanks', 'danke', 'merci', 'gracias', 'grazie', '谢谢'),
    ('yes', 'ja', 'oui', 'sí', 'sì', '是'),
    ('friend', 'freund', 'ami', 'amigo', 'amico', '朋友'),
    ('house', 'haus', 'maison', 'casa', 'casa', '房子'),
    ('book', 'buch', 'livre', 'libro', 'libro', '书'),
    ('water', 'wasser', 'eau', 'agua', 'acqua', '水'),
]


class Fault(Exception):
    pass


def index(lang):
    if lang not in LANGS:
        raise Fault('Unknown language: %s' % lang)
    return LANGS.index(lang)


def guess(text):
    words = re.findall(r'\w+', text.lower())
    hits = [sum(1 for w in words for row in WORDS if row[i] == w) for i in range(len(LANGS))]
    return LANGS[hits.index(max(hits))]


def translate(text, source, target):
    s, t = index(source), index(target)
    table = {row[s]: row[t] for row in WORDS}

    def word(m):
        w = m.group(0)
        out = table.get(w.lower())
        if out is None:
            return w
        return out[:1].upper() + out[1:] if w[:1].isupper() else out

    return re.sub(r'\w+', word, text)


def call(op, args):
    if op == 'GetProviders':
        langs = ''.join('<languages>%s</languages>' % l for l in LANGS)
        return '<return>%s<name>%s</name></return>' % (langs, escape(PROVIDER))
    if op == 'TranslateFromTo':
        text = translate(args.get('text', ''), args.get('fromLang'), args.get('toLang'))
    elif op == 'TranslateTo':
        text = args.get('text', '')
        text = translate(text, guess(text), args.get('toLang'))
    else:
        raise Fault('Unknown operation: %s' % op)
    return '<return>%s</return>' % escape(text)


def envelope(body):
    return ('<?xml version="1.0" encoding="utf-8"?><S:Envelope xmlns:S="%s"><S:Body>%s</S:Body>'
            '</S:Envelope>' % (SOAP, body)).encode('utf-8')


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        data = self.rfile.read(int(self.headers.get('Content-Length', 0)))
        try:
            request = ET.fromstring(data).find('{%s}Body' % SOAP)[0]
            op = request.tag.split('}')[-1]
            args = {child.tag: child.text or '' for child in request}
            body = '<ns2:%sResponse xmlns:ns2="%s">%s</ns2:%sResponse>' % (op, NS, call(op, args), op)
            status = 200
        except Fault as e:
            body = ('<S:Fault><faultcode>S:Server</faultcode><faultstring>%s</faultstring><detail/></S:Fault>'
                    % escape(str(e)))
            status = 500
        out = envelope(body)
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(out)))
        self.end_headers()
        self.wfile.write(out)

    def log_message(self, fmt, *args):
        pass


if __name__ == '__main__':
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 10300
    server = ThreadingHTTPServer(('127.0.0.1', port), Handler)
    print('translator stand-in on http://127.0.0.1:%d/ProntoServices/Translator' % port, flush=True)
    server.serve_forever()
