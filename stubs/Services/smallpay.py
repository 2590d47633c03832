"""Stand-in for the SmallPay REST API (instalment plans paid by card, with a payment link mailed to the payer) that
003_DorveVex calls under URL_SmallPay + public/api/sites/<domain>/. It keeps the plans it is sent, keyed by the
sale's payment id, and answers their states. Nothing is ever paid by itself: a plan stays IN ATTIVAZIONE and its
instalments DA PAGARE until a test's own call (POST test/state) sets other states."""
import datetime, json, re

PREFIX = '/smallpay'
STATE = {'next_id': 5000, 'plans': {}}


def _next():
    STATE['next_id'] += 1
    return STATE['next_id']


def _json(status, obj):
    return status, 'application/json', json.dumps(obj)


def _error(status, error, message):
    return _json(status, {'error': error, 'status': error, 'message': message})


def _merchant(info):
    return isinstance(info, dict) and info.get('idMerchant') and re.fullmatch(r'[0-9a-f]{40}', str(info.get('hashPass', '')))


def _cents(v):
    return int(str(v).strip() or '0')


def _plan_reply(p):
    return {'status': p['status'], 'installments': [dict(i) for i in p['installments']]}


def handle(method, path, query, headers, body):
    try:
        req = json.loads(body.decode('utf-8')) if body else {}
    except ValueError:
        return _error(400, 'Bad Request', 'invalid JSON')
    if path.strip('/') == 'test/state' and method == 'POST':
        # a test's own call: {"domain", "paymentId", "status"?, "installmentId"?, "transactionStatus"?}
        p = STATE['plans'].get('%s/%s' % (req.get('domain'), req.get('paymentId')))
        if p is None:
            return _error(404, 'Not Found', 'plan not found')
        if req.get('status'):
            p['status'] = req['status']
        for i in p['installments']:
            if str(i['installmentId']) == str(req.get('installmentId')) and req.get('transactionStatus'):
                i['transactionStatus'] = req['transactionStatus']
                i['transactionDate'] = datetime.date.today().isoformat() if req['transactionStatus'] == 'PAGATO' else ''
        return _json(200, _plan_reply(p))
    m = re.fullmatch(r'/public/api/sites/([^/]+)/(recurrences|retrieveRecurrences|installments/delete|payments/regenerate)(?:/([^/]+))?', path)
    if not m or method != 'POST':
        return _error(404, 'Not Found', 'no such operation')
    domain, op, pid = m.groups()
    if op == 'recurrences':
        if not _merchant(req.get('merchantInfo')):
            return _error(401, 'Unauthorized', 'merchant not recognised')
        payer = req.get('payer') or {}
        n = int(req.get('totalRecurrences') or 0)
        total = _cents(req.get('totalAmount', 0))
        first = _cents(req.get('firstPaymentAmount', 0))
        missing = [k for k in ('serviceSmallpay', 'redirectUrl') if not req.get(k)]
        if not payer.get('eMailAddress'):
            missing.append('payer.eMailAddress')
        if n < 1 or total <= 0:
            missing.append('totalRecurrences/totalAmount')
        if missing:
            return _json(400, {'error': 'Bad Request', 'status': 'Validation Error', 'errorsDescription': ', '.join(missing) + ' not valid'})
        key = '%s/%s' % (domain, pid)
        if key in STATE['plans'] and STATE['plans'][key]['status'] != 'NON ATTIVO':
            return _error(409, 'Conflict', 'a plan for this payment already exists')
        amounts = [first] + [(total - first) // (n - 1)] * (n - 1) if first > 0 and n > 1 else [total // n] * n
        amounts[-1] += total - sum(amounts)
        today = datetime.date.today()
        inst = []
        for k, a in enumerate(amounts):
            y, mth = divmod(today.month - 1 + k, 12)
            due = datetime.date(today.year + y, mth + 1, min(today.day, 28))
            inst.append({'installmentId': _next(), 'payableBy': due.isoformat(), 'transactionDate': '',
                         'amount': round(a / 100.0, 2), 'transactionStatus': 'DA PAGARE'})
        op_id = str(_next())
        STATE['plans'][key] = {'operationId': op_id, 'status': 'IN ATTIVAZIONE', 'merchant': req['merchantInfo']['idMerchant'],
                               'payer': payer, 'service': req['serviceSmallpay'], 'description': req.get('description', ''),
                               'flexPay': str(req.get('FlexPay', '')).lower() == 'true', 'totalAmount': total,
                               'firstPaymentAmount': first, 'installments': inst, 'regenerated': 0}
        return _json(200, {'operationId': op_id, 'paymentUrl': 'http://127.0.0.1:18000/smallpay/pay/' + op_id})
    if op == 'retrieveRecurrences':
        if not _merchant(req):
            return _error(401, 'Unauthorized', 'merchant not recognised')
        p = STATE['plans'].get('%s/%s' % (domain, pid))
        if p is None:
            return _error(404, 'Not Found', 'plan not found')
        return _json(200, _plan_reply(p))
    if not _merchant(req.get('merchantInfo')):
        return _error(401, 'Unauthorized', 'merchant not recognised')
    if op == 'installments/delete':
        ids = [str(i.get('installmentId')) for i in req.get('installments') or []]
        found = [i for p in STATE['plans'].values() if p['merchant'] == req['merchantInfo']['idMerchant']
                 for i in p['installments'] if str(i['installmentId']) in ids]
        if not ids or len(found) != len(ids):
            return _error(404, 'Not Found', 'installment not found')
        if any(i['transactionStatus'] != 'DA PAGARE' for i in found):
            return _error(409, 'Conflict', 'only unpaid installments can be deleted')
        for i in found:
            i['transactionStatus'] = 'ELIMINATO'
        return _json(200, {'installments': [dict(i) for i in found]})
    # payments/regenerate
    p = STATE['plans'].get('%s/%s' % (domain, req.get('paymentId')))
    if p is None:
        return _error(404, 'Not Found', 'plan not found')
    if p['installments'][0]['transactionStatus'] == 'PAGATO':
        return _error(409, 'Conflict', 'first payment already made')
    p['regenerated'] += 1
    return _json(200, {'operationId': p['operationId'], 'paymentUrl': 'http://127.0.0.1:18000/smallpay/pay/' + p['operationId']})
