#!/usr/bin/env python3
"""Stand-in for the ERP installation that part 020 (Import/Export Mago.Net) posts its documents to: a small SOAP
server on this machine with the two services that the MagoImporter library calls (stubs/MagoImporter).

usage: python3 mago_server.py <port> <folder> <installation> <user> <password> <company>

http://127.0.0.1:<port>/<installation>/LoginManager.asmx
  Login(userName, password, companyName, askingProcess, producerKey, userType, overWriteLogin)
      -> LoginResult 0 and a new authenticationToken; 1 when companyName is not <company>, 2 when the user name or
         password is wrong, 3 when the user has a session and overWriteLogin is false. Logged in <folder>/sessions.log.
  LogOff(authenticationToken) ends the session (logged too).
http://127.0.0.1:<port>/<installation>/DocumentServices.asmx
  SetData(authenticationToken, documentNamespace, profile, xmlData)
      -> "" when the document is kept: stored as <folder>/<company>/<NNNN>_<root element>.xml and listed in
         <folder>/documents.log (number, company, user, tbNamespace, xTechProfile, documentNamespace, profile, file);
         else the reason: no session for the token, a document that is not XML, or one without tbNamespace.
Other paths answer 404, other calls a SOAP fault. It listens on 127.0.0.1 only and runs until killed.
"""
import os
import sys
import threading
import uuid
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
SERVICES = {'LoginManager': 'urn:MagoNet:LoginManager', 'DocumentServices': 'urn:MagoNet:DocumentServices'}

port, folder, installation, user, password, company = sys.argv[1:7]
sessions = {}
lock = threading.Lock()


def log(name, *fields):
    with open(os.path.join(folder, name), 'a', encoding='utf-8') as f:
        f.write('\t'.join(str(x) for x in fields) + '\n')


def login(a):
    if a.get('companyName') != company:
        return [('LoginResult', 1), ('authenticationToken', '')]
    if a.get('userName') != user or a.get('password') != password:
        return [('LoginResult', 2), ('authenticationToken', '')]
    with lock:
        if a.get('overWriteLogin') != 'true' and user in sessions.values():
            return [('LoginResult', 3), ('authenticationToken', '')]
        token = str(uuid.uuid4())
        sessions[token] = user
        log('sessions.log', 'login', user, company, a.get('askingProcess', ''), a.get('userType', ''), token)
    return [('LoginResult', 0), ('authenticationToken', token)]


def logoff(a):
    with lock:
        if sessions.pop(a.get('authenticationToken'), None) is not None:
            log('sessions.log', 'logoff', a.get('authenticationToken'))
    return []


def set_data(a):
    with lock:
        who = sessions.get(a.get('authenticationToken'))
        if who is None:
            return [('SetDataResult', 'No session for this authentication token')]
        data = a.get('xmlData', '')
        try:
            root = ET.fromstring(data.encode('utf-8'))
        except ET.ParseError as e:
            return [('SetDataResult', 'The document is not XML: %s' % e)]
        if not root.get('tbNamespace'):
            return [('SetDataResult', 'The document has no tbNamespace')]
        os.makedirs(os.path.join(folder, company), exist_ok=True)
        number = len(os.listdir(os.path.join(folder, company))) + 1
        name = '%04d_%s.xml' % (number, root.tag.split('}')[-1])
        with open(os.path.join(folder, company, name), 'w', encoding='utf-8') as f:
            f.write(data)
        log('documents.log', number, company, who, root.get('tbNamespace'), root.get('xTechProfile', ''),
            a.get('documentNamespace', ''), a.get('profile', ''), name)
    return [('SetDataResult', '')]


CALLS = {('LoginManager', 'Login'): login, ('LoginManager', 'LogOff'): logoff,
         ('DocumentServices', 'SetData'): set_data}


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def log_message(self, fmt, *args):
        sys.stderr.write('%s %s\n' % (self.command, fmt % args))

    def answer(self, code, body=b''):
        self.send_response(code)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def envelope(self, inner):
        return ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="%s"><soap:Body>%s</soap:Body>'
                '</soap:Envelope>' % (SOAP, inner)).encode('utf-8')

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length', '0')))
        parts = self.path.strip('/').split('/')
        service = parts[1][:-5] if len(parts) == 2 and parts[0] == installation and parts[1].endswith('.asmx') else None
        if service not in SERVICES:
            return self.answer(404)
        try:
            call = ET.fromstring(body).find('{%s}Body' % SOAP)[0]
            method = call.tag.split('}')[-1]
            args = {c.tag.split('}')[-1]: c.text or '' for c in call}
            result = CALLS[(service, method)](args)
        except Exception as e:
            fault = '<soap:Fault><faultcode>soap:Client</faultcode><faultstring>%s</faultstring></soap:Fault>' % escape(repr(e))
            return self.answer(500, self.envelope(fault))
        inner = ''.join('<%s>%s</%s>' % (k, escape(str(v)), k) for k, v in result)
        self.answer(200, self.envelope('<%sResponse xmlns="%s">%s</%sResponse>' % (method, SERVICES[service], inner, method)))


if __name__ == '__main__':
    os.makedirs(folder, exist_ok=True)
    ThreadingHTTPServer(('127.0.0.1', int(port)), Handler).serve_forever()
