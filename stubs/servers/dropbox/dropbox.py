#!/usr/bin/env python3
"""Stand-in for the Dropbox Core API v1 (used by 002 EvvelioNetStorage and 016 ProntoDropboxKey),
which the service no longer runs. It listens on 127.0.0.1 and serves the calls the code makes from
a folder of this machine:

    python3 dropbox.py --port 10200 --folder DIR --app KEY SECRET

OAuth 1.0: /1/oauth/request_token, the page /1/oauth/authorize (its "allow_access" button allows
the request token), /1/oauth/access_token. Every API call must carry an access token issued here,
signed (HMAC-SHA1) with the app's secret. API: metadata, fileops (create_folder, delete, move,
copy), files (GET), files_put (PUT) and media (a link under /media/ that serves the file).
"""
import argparse, base64, hashlib, hmac, json, os, secrets, shutil, time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qsl, quote, unquote

requests = {}   # request token -> [secret, allowed]
access = {}     # access token -> secret


def enc(s):
    return quote(s, safe='-_.~')


class Handler(BaseHTTPRequestHandler):
    def reply(self, code, body, ctype='application/json'):
        data = body if isinstance(body, bytes) else (json.dumps(body) if ctype == 'application/json' else body).encode()
        self.send_response(code)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        try:
            self.wfile.write(data)
        except (BrokenPipeError, ConnectionResetError):
            pass

    def error(self, code, text):
        self.reply(code, {'error': text})

    def signed(self, secret):
        """True when the request is signed by the app and the token of this secret."""
        raw_path, _, raw_query = self.path.partition('?')
        params = parse_qsl(raw_query, keep_blank_values=True)
        sig = dict(params).get('oauth_signature', '')
        norm = '&'.join(sorted(enc(k) + '=' + enc(v) for k, v in params if k != 'oauth_signature'))
        url = 'http://' + self.headers['Host'].lower() + raw_path
        base = '&'.join([self.command, enc(url), enc(norm)])
        key = enc(APP_SECRET) + '&' + enc(secret)
        good = base64.b64encode(hmac.new(key.encode(), base.encode(), hashlib.sha1).digest()).decode()
        return dict(params).get('oauth_consumer_key') == APP_KEY and hmac.compare_digest(sig, good)

    def local(self, path):
        full = os.path.normpath(os.path.join(FOLDER, path.lstrip('/')))
        return full if full == FOLDER or full.startswith(FOLDER + os.sep) else None

    def metadata(self, path, root, listing=False):
        full = self.local(path)
        st = os.stat(full)
        meta = {'path': path, 'root': root, 'is_dir': os.path.isdir(full),
                'bytes': 0 if os.path.isdir(full) else st.st_size,
                'modified': time.strftime('%a, %d %b %Y %H:%M:%S +0000', time.gmtime(st.st_mtime))}
        if listing and meta['is_dir']:
            meta['contents'] = [self.metadata(path.rstrip('/') + '/' + n, root) for n in sorted(os.listdir(full))]
        return meta

    def route(self):
        raw_path, _, raw_query = self.path.partition('?')
        path = unquote(raw_path)
        query = dict(parse_qsl(raw_query, keep_blank_values=True))
        token = query.get('oauth_token', '')

        if path.startswith('/media/'):
            full = self.local(path[len('/media'):])
            return self.reply(200, open(full, 'rb').read(), 'application/octet-stream') if full and os.path.isfile(full) \
                else self.error(404, 'File not found')
        if path == '/1/oauth/authorize':
            if self.command == 'POST':
                form = dict(parse_qsl(self.rfile.read(int(self.headers.get('Content-Length', 0))).decode()))
                if form.get('oauth_token') in requests and 'allow_access' in form:
                    requests[form['oauth_token']][1] = True
                    return self.reply(200, '<html><body>The app is allowed.</body></html>', 'text/html')
                return self.error(400, 'Unknown request token')
            return self.reply(200, '<html><body><form method="post" action="/1/oauth/authorize">'
                              '<input type="hidden" name="oauth_token" value="%s">'
                              '<input type="submit" name="allow_access" value="Allow"></form></body></html>'
                              % token, 'text/html')
        if path == '/1/oauth/request_token':
            if not self.signed(''):
                return self.error(401, 'Bad signature')
            t, s = secrets.token_hex(8), secrets.token_hex(8)
            requests[t] = [s, False]
            return self.reply(200, 'oauth_token_secret=%s&oauth_token=%s' % (s, t), 'text/plain')
        if path == '/1/oauth/access_token':
            if token not in requests or not self.signed(requests[token][0]):
                return self.error(401, 'Bad request token or signature')
            if not requests[token][1]:
                return self.error(401, 'Request token has not been authorized')
            del requests[token]
            t, s = secrets.token_hex(8), secrets.token_hex(8)
            access[t] = s
            return self.reply(200, 'oauth_token_secret=%s&oauth_token=%s' % (s, t), 'text/plain')

        if token not in access or not self.signed(access[token]):
            return self.error(401, 'Bad or expired token')

        for prefix in ('/1/metadata/', '/1/files/', '/1/files_put/', '/1/media/'):
            if path.startswith(prefix):
                root, _, p = path[len(prefix):].partition('/')
                p = '/' + p
                full = self.local(p)
                if full is None:
                    return self.error(400, 'Bad path')
                if prefix == '/1/files_put/' and self.command == 'PUT':
                    length = int(self.headers.get('Content-Length', 0))
                    data = self.rfile.read(length)
                    if len(data) != length:
                        return self.error(400, 'Upload incomplete')
                    os.makedirs(os.path.dirname(full), exist_ok=True)
                    with open(full, 'wb') as f:
                        f.write(data)
                    return self.reply(200, self.metadata(p, root))
                if not os.path.exists(full):
                    return self.error(404, 'Path not found')
                if prefix == '/1/metadata/' and self.command == 'GET':
                    return self.reply(200, self.metadata(p, root, query.get('list') != 'false'))
                if prefix == '/1/files/' and self.command == 'GET' and os.path.isfile(full):
                    return self.reply(200, open(full, 'rb').read(), 'application/octet-stream')
                if prefix == '/1/media/' and self.command == 'POST':
                    return self.reply(200, {'url': 'http://%s/media%s' % (self.headers['Host'], quote(p)),
                                            'expires': time.strftime('%a, %d %b %Y %H:%M:%S +0000',
                                                                     time.gmtime(time.time() + 4 * 3600))})
                return self.error(405, 'Request method not expected')

        if path.startswith('/1/fileops/') and self.command == 'POST':
            op, root = path[len('/1/fileops/'):], query.get('root', '')
            if op in ('create_folder', 'delete'):
                p = query.get('path', '')
                full = self.local(p)
                if not full or full == FOLDER:
                    return self.error(400, 'Bad path')
                if op == 'create_folder':
                    if os.path.exists(full):
                        return self.error(403, 'A file or folder already exists at that path')
                    os.makedirs(full)
                    return self.reply(200, self.metadata(p, root))
                if not os.path.exists(full):
                    return self.error(404, 'Path not found')
                meta = self.metadata(p, root)
                meta['is_deleted'] = True
                shutil.rmtree(full) if os.path.isdir(full) else os.remove(full)
                return self.reply(200, meta)
            if op in ('move', 'copy'):
                src, dst = self.local(query.get('from_path', '')), self.local(query.get('to_path', ''))
                if not src or not dst or FOLDER in (src, dst):
                    return self.error(400, 'Bad path')
                if not os.path.exists(src):
                    return self.error(404, 'Path not found')
                if os.path.exists(dst):
                    return self.error(403, 'A file or folder already exists at that path')
                if op == 'move':
                    os.rename(src, dst)
                elif os.path.isdir(src):
                    shutil.copytree(src, dst)
                else:
                    shutil.copy2(src, dst)
                return self.reply(200, self.metadata(query['to_path'], root))
        return self.error(404, 'Unknown call')

    do_GET = do_POST = do_PUT = route


if __name__ == '__main__':
    parser = argparse.ArgumentParser()
    parser.add_argument('--port', type=int, default=10200)
    parser.add_argument('--folder', required=True)
    parser.add_argument('--app', nargs=2, metavar=('KEY', 'SECRET'), required=True)
    args = parser.parse_args()
    FOLDER = os.path.realpath(args.folder)
    APP_KEY, APP_SECRET = args.app
    os.makedirs(FOLDER, exist_ok=True)
    ThreadingHTTPServer(('127.0.0.1', args.port), Handler).serve_forever()
