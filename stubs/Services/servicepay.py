"""Stand-in for the ServicePay REST API (recurring card/SEPA payment plans) that 003_DorveVex calls under
URL_ServicePay. It keeps the sales and instalments it is sent and answers their states. Nothing is ever paid by
itself: a sale stays NEW and its instalments PLANNED until a test's own call (POST test/state) sets other states.
The same call can make reads of a sale fail as the real service can: "read_reply" "empty" (a gateway timeout, no
body) or "error" (outcome false); "" reads it again."""
import datetime, json

PREFIX = '/servicepay'
STATE = {'next_id': 1000, 'sales': {}}


def _next():
    STATE['next_id'] += 1
    return STATE['next_id']


def _reply(status, data=None, success=True, code='OK', message='', description=''):
    out = {'outcome': {'success': success, 'code': code, 'message': message, 'description': description}}
    if data is not None:
        out['data'] = data
    return status, 'application/json', json.dumps(out)


def _fail(status, code, message):
    return _reply(status, None, False, code, message, message)


def _sale(sale_id):
    return STATE['sales'].get(str(sale_id))


def _data(s):
    return {'sale_id': s['sale_id'], 'sale_status': s['sale_status'], 'sale_amount': s['sale_amount'],
            'instalments': [dict(i) for i in s['instalments']]}


def handle(method, path, query, headers, body):
    path = path.strip('/')
    try:
        req = json.loads(body.decode('utf-8')) if body else {}
    except ValueError:
        return _fail(400, 'BAD_REQUEST', 'invalid JSON')
    if path == 'test/state' and method == 'POST':
        # a test's own call: {"sale_id", "sale_status"?, "instalment_id"?, "instalment_status"?, "payment_method_type"?,
        # "read_reply"?}
        s = _sale(req.get('sale_id'))
        if s is None:
            return _fail(404, 'NOT_FOUND', 'sale not found')
        if req.get('sale_status'):
            s['sale_status'] = req['sale_status']
        if 'read_reply' in req:
            s['read_reply'] = req['read_reply']
        for i in s['instalments']:
            if str(i['instalment_id']) == str(req.get('instalment_id')):
                if req.get('instalment_status'):
                    i['instalment_status'] = req['instalment_status']
                if req.get('payment_method_type'):
                    i['payment_method_type'] = req['payment_method_type']
        return _reply(200, _data(s))
    auth = headers.get('Authorization') or ''
    if not auth.startswith('Bearer ') or len(auth) <= len('Bearer '):
        return _fail(401, 'UNAUTHORIZED', 'missing token')
    if path == 'sale' and method == 'POST':
        for k in ('merchant_code', 'customer_email', 'sale_amount', 'instalments'):
            if req.get(k) in (None, ''):
                return _fail(400, 'VALIDATION_ERROR', k + ' is required')
        sepa = str(req.get('sepa', '')).lower() == 'true'
        s = {'sale_id': _next(), 'sale_status': 'NEW', 'merchant_code': req['merchant_code'],
             'customer_email': req['customer_email'], 'service': req.get('service', ''), 'sale_date': req.get('sale_date'),
             'sale_amount': req['sale_amount'], 'name': req.get('name'), 'surname': req.get('surname'), 'sepa': sepa,
             'previous_sale_id': req.get('previous_sale_id'), 'replace_sale': req.get('replace_sale'),
             'created': datetime.datetime.now().isoformat(), 'instalments': []}
        for r in req['instalments']:
            s['instalments'].append({'instalment_id': _next(), 'amount': r.get('amount'), 'expiry_date': r.get('expiry_date'),
                                     'instalment_status': 'PLANNED', 'payment_method_type': 'SEPA' if sepa else 'CARD'})
        prev = _sale(req.get('previous_sale_id'))
        if prev is not None and req.get('replace_sale') == 'Y':
            prev['sale_status'] = 'CANCELED'
            prev['replaced_by'] = s['sale_id']
        STATE['sales'][str(s['sale_id'])] = s
        return _reply(200, _data(s))
    if path.startswith('sale/') and method == 'GET':
        s = _sale(path[5:])
        if s is None:
            return _fail(404, 'NOT_FOUND', 'sale not found')
        if s.get('read_reply') == 'empty':
            return 504, 'application/json', ''
        if s.get('read_reply') == 'error':
            return _fail(503, 'SERVICE_UNAVAILABLE', 'service temporarily unavailable')
        return _reply(200, _data(s))
    if path in ('sale/cancel', 'instalment/close') and method == 'POST':
        s = _sale(req.get('sale_id'))
        if s is None or s['merchant_code'] != req.get('merchant_code'):
            return _fail(404, 'NOT_FOUND', 'sale not found')
        if path == 'sale/cancel':
            s['sale_status'] = 'CANCELED'
            for i in s['instalments']:
                if i['instalment_status'] not in ('PAID', 'CLOSED'):
                    i['instalment_status'] = 'CANCELED'
            return _reply(200, _data(s))
        for i in s['instalments']:
            if str(i['instalment_id']) == str(req.get('instalment_id')):
                if i['instalment_status'] == 'PAID':
                    return _fail(409, 'INSTALMENT_PAID', 'instalment already paid')
                i['instalment_status'] = 'CLOSED'
                return _reply(200, _data(s))
        return _fail(404, 'NOT_FOUND', 'instalment not found')
    return _fail(404, 'NOT_FOUND', 'no such operation')
