#!/usr/bin/env python3
"""Stand-in for the e-shop's web service that the synchronisation program of parts 035/036
(Warehouse.SummerCartSynchronization.exe) talks to through the client in stubs/SummerCartSync: a small HTTP server on
this machine taking the XML the client posts (HTTP basic authentication with <user>/<password>, else 401).

usage: python3 summercart_shop.py <port> <folder> <user> <password>

POST http://127.0.0.1:<port>/Modify         <scSoapApiModifyRequest> with one kind of operations, e.g. <ProductOperation>:
     kept as <folder>/<kind>.xml (the latest per kind, e.g. Product.xml), listed in <folder>/modify.log (kind, count);
     answers <scSoapApiModifyResponse><ProductOperationResult> with "Added" or "Updated" per operation (Updated when
     the kind's previous file had its sync id, the entity's first element).
POST .../GetCustomers  answers <folder>/customers.xml (<Customers> with <Customer> and <CustomerAddress> elements) as it
     is, or an empty <Customers/>.
POST .../GetOrders     answers the <Order> elements of <folder>/orders.xml (<Orders>) not yet confirmed, and those
     confirmed with another <OrderStatusId> than now, marked <State>CHANGED</State>.
POST .../ConfirmOrders <Orders> of saved orders: each order's Id and OrderStatusId noted in <folder>/confirmed.txt;
     answers the orders back.
Other paths answer 404. It listens on 127.0.0.1 only and runs until killed.
"""
import os
import sys
import threading
import base64
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

port, folder, user, password = sys.argv[1:5]
AUTH = 'Basic ' + base64.b64encode(('%s:%s' % (user, password)).encode('utf-8')).decode('ascii')
lock = threading.Lock()


def path(name):
    return os.path.join(folder, name)


def confirmed():
    if not os.path.exists(path('confirmed.txt')):
        return {}
    with open(path('confirmed.txt'), encoding='utf-8') as f:
        return dict(line.rstrip('\n').split('\t') for line in f if '\t' in line)


def modify(body):
    request = ET.fromstring(body)
    answer = ET.Element('scSoapApiModifyResponse')
    for kind in request:
        name = kind.tag[:-len('Operation')]
        before = set()
        if os.path.exists(path(name + '.xml')):
            before = {ET.tostring(op.find(name)[0]) for op in ET.parse(path(name + '.xml')).getroot().find(kind.tag)}
        result = ET.SubElement(answer, kind.tag + 'Result')
        for op in kind:
            ET.SubElement(result, 'string').text = 'Updated' if ET.tostring(op.find(name)[0]) in before else 'Added'
        with open(path(name + '.xml'), 'wb') as f:
            f.write(body)
        with open(path('modify.log'), 'a', encoding='utf-8') as f:
            f.write('%s\t%d\n' % (name, len(kind)))
    return ET.tostring(answer, encoding='utf-8')


def get_customers(body):
    if not os.path.exists(path('customers.xml')):
        return b'<Customers/>'
    with open(path('customers.xml'), 'rb') as f:
        return f.read()


def get_orders(body):
    answer = ET.Element('Orders')
    if os.path.exists(path('orders.xml')):
        done = confirmed()
        for order in ET.parse(path('orders.xml')).getroot().findall('Order'):
            number, status = order.findtext('Id'), order.findtext('OrderStatusId', '')
            if number in done and done[number] == status:
                continue
            if number in done:
                ET.SubElement(order, 'State').text = 'CHANGED'
            answer.append(order)
    return ET.tostring(answer, encoding='utf-8')


def confirm_orders(body):
    orders = ET.fromstring(body)
    done = confirmed()
    for order in orders.findall('Order'):
        done[order.findtext('Id')] = order.findtext('OrderStatusId', '')
    with open(path('confirmed.txt'), 'w', encoding='utf-8') as f:
        f.writelines('%s\t%s\n' % item for item in done.items())
    return body


CALLS = {'/Modify': modify, '/GetCustomers': get_customers, '/GetOrders': get_orders, '/ConfirmOrders': confirm_orders}


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def log_message(self, fmt, *args):
        sys.stderr.write('%s %s\n' % (self.command, fmt % args))

    def answer(self, code, body=b'', headers=()):
        self.send_response(code)
        for k, v in headers:
            self.send_header(k, v)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length', '0')))
        if self.path not in CALLS:
            return self.answer(404)
        if self.headers.get('Authorization') != AUTH:
            return self.answer(401, headers=[('WWW-Authenticate', 'Basic realm="shop"')])
        with lock:
            self.answer(200, CALLS[self.path](body))


os.makedirs(folder, exist_ok=True)
ThreadingHTTPServer(('127.0.0.1', int(port)), Handler).serve_forever()
