#!/usr/bin/env python3
"""Stand-in for the Microsoft Graph mail service that the eMailService's Graph profiles fetch from
(GraphBaseUrl), which cannot be had here. It serves the maildirs that servers.sh makes,
MAILBOXES/USER, where USER is the Graph user id (the profile's SharedMailboxEmail), with only the
requests that stubs/Graph sends, below any base path:
  GET   /users/{id}/mailFolders               Inbox (the maildir's root) and one per subfolder
  GET   /users/{id}/mailFolders/{fid}/messages?$top=N   the mails of one folder, at most N
  GET   /users/{id}/messages/{mid}/attachments  each attachment as a fileAttachment
  PATCH /users/{id}/messages/{mid}            {"isRead": ...} sets or clears the maildir flag S
A request without a bearer token gets 401, an unknown user or mail 404.
  Usage: GraphServer.py MAILBOXES PORT       (listens on 127.0.0.1)
"""
import base64
import json
import os
import re
import sys
from datetime import timezone
from email import policy
from email.parser import BytesParser
from email.utils import getaddresses, parsedate_to_datetime
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, unquote, urlsplit

MAILBOXES = sys.argv[1]
ROUTE = re.compile(r'/users/([^/]+)/(?:mailFolders/([^/]+)/)?(mailFolders|messages)(?:/([^/]+)(/attachments)?)?$')


def flags(path):
    name = os.path.basename(path)
    return name.split(':2,', 1)[1] if ':2,' in name else ''


def folders(root):
    """The maildir's subfolders, by name (without the leading dot)."""
    return sorted(d[1:] for d in os.listdir(root) if d.startswith('.') and os.path.isdir(os.path.join(root, d, 'cur')))


def mails(root, folder=None):
    """The mails of one folder (inbox: the maildir's root) or of all, by id (the file name without its flags)."""
    found = {}
    for box in [folder] if folder else ['inbox'] + folders(root):
        path = root if box == 'inbox' else os.path.join(root, '.' + box)
        for sub in ('new', 'cur'):
            for name in sorted(os.listdir(os.path.join(path, sub))):
                found[name.split(':', 1)[0]] = os.path.join(path, sub, name)
    return found


def read(path):
    with open(path, 'rb') as f:
        return BytesParser(policy=policy.default).parse(f)


def recipient(name_address):
    return {'emailAddress': {'name': name_address[0], 'address': name_address[1]}}


def message(mid, path):
    mail = read(path)
    body = mail.get_body(preferencelist=('html', 'plain'))
    item = {'id': mid, 'subject': mail['Subject'], 'isRead': 'S' in flags(path),
            'toRecipients': [recipient(a) for a in getaddresses(mail.get_all('To', []))],
            'body': {'contentType': 'html' if body is not None and body.get_content_subtype() == 'html' else 'text',
                     'content': body.get_content() if body is not None else ''}}
    if mail['From']:
        item['from'] = recipient(getaddresses([mail['From']])[0])
    if mail['Date']:
        sent = parsedate_to_datetime(mail['Date'])
        sent = sent if sent.tzinfo else sent.replace(tzinfo=timezone.utc)
        item['sentDateTime'] = sent.astimezone(timezone.utc).strftime('%Y-%m-%dT%H:%M:%SZ')
    return item


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        self.answer('GET')

    def do_PATCH(self):
        self.answer('PATCH')

    def reply(self, status, content):
        data = json.dumps(content).encode()
        self.send_response(status)
        self.send_header('Content-Type', 'application/json')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def error(self, status, code, text):
        self.reply(status, {'error': {'code': code, 'message': text}})

    def answer(self, method):
        if not self.headers.get('Authorization', '').startswith('Bearer '):
            return self.error(401, 'InvalidAuthenticationToken', 'Access token is empty.')
        url = urlsplit(self.path)
        route = ROUTE.search(url.path)
        if route is None:
            return self.error(404, 'BadRequest', 'Resource not found for the segment.')
        user, folder, kind, mid, attachments = unquote(route[1]), unquote(route[2] or ''), route[3], unquote(route[4] or ''), route[5]
        root = os.path.join(MAILBOXES, user)
        if not os.path.isdir(os.path.join(root, 'cur')):
            return self.error(404, 'ErrorInvalidUser', f'The requested user {user!r} is invalid.')
        if kind == 'mailFolders' and not mid and not folder and method == 'GET':
            return self.reply(200, {'value': [{'id': 'inbox', 'displayName': 'Inbox'}] + [{'id': d, 'displayName': d} for d in folders(root)]})
        if kind != 'messages' or (folder and mid):
            return self.error(405, 'ErrorInvalidRequest', 'The method is not allowed here.')
        if folder and folder != 'inbox' and folder not in folders(root):
            return self.error(404, 'ErrorItemNotFound', 'The specified folder was not found in the store.')
        box = mails(root, folder)
        if not mid and method == 'GET':
            top = int(parse_qs(url.query).get('$top', ['10'])[0])
            return self.reply(200, {'value': [message(i, p) for i, p in list(box.items())[:top]]})
        if mid not in box:
            return self.error(404, 'ErrorItemNotFound', 'The specified object was not found in the store.')
        path = box[mid]
        if attachments and method == 'GET':
            return self.reply(200, {'value': [
                {'@odata.type': '#microsoft.graph.fileAttachment', 'id': str(n), 'name': part.get_filename(),
                 'contentType': part.get_content_type(),
                 'contentBytes': base64.b64encode(part.get_payload(decode=True)).decode()}
                for n, part in enumerate(read(path).iter_attachments())]})
        if not attachments and method == 'PATCH':
            change = json.loads(self.rfile.read(int(self.headers.get('Content-Length', 0))) or b'{}')
            marks = set(flags(path))
            if 'isRead' in change:
                (marks.add if change['isRead'] else marks.discard)('S')
            target = os.path.join(os.path.dirname(os.path.dirname(path)), 'cur', mid + ':2,' + ''.join(sorted(marks)))
            os.rename(path, target)
            return self.reply(200, message(mid, target))
        return self.error(405, 'ErrorInvalidRequest', 'The method is not allowed here.')


if __name__ == '__main__':
    ThreadingHTTPServer(('127.0.0.1', int(sys.argv[2])), Handler).serve_forever()
