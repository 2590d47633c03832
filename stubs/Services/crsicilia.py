"""Stand-in for the type-2 sports body registration API (Impostazioni_Enti_Tesseramento.Tipo_Ente = 2) that
010_BWTesseramenti calls: POST <URL>login with JSON {username, password} -> {auth: true, token} or {auth: false, message};
POST <URL>tesseramento with 'Authorization: Bearer <token>' and the member's JSON -> {codice_tessera} or {message}.
Accounts are added by the caller: POST /crsicilia/accounts?username=&password=. Tokens and registrations are kept in STATE."""
import json, uuid

PREFIX = '/crsicilia'
STATE = {'accounts': [], 'tokens': {}, 'registrations': [], 'count': 0}
NEEDED = ('disciplina', 'codice_affiliazione', 'nome', 'cognome', 'codice_fiscale')


def reply(status, obj):
    return status, 'application/json', json.dumps(obj)


def handle(method, path, query, headers, body):
    if path == '/accounts' and method == 'POST':
        STATE['accounts'].append({'username': query.get('username', ''), 'password': query.get('password', '')})
        return 200, 'text/plain', 'ok'
    try:
        data = json.loads(body or b'{}')
    except ValueError:
        return reply(400, {'message': 'JSON non valido'})
    if path == '/login' and method == 'POST':
        user = data.get('username')
        if not any(a['username'] == user and a['password'] == data.get('password') for a in STATE['accounts']):
            return reply(401, {'auth': False, 'message': 'Credenziali non valide'})
        token = uuid.uuid4().hex
        STATE['tokens'][token] = user
        return reply(200, {'auth': True, 'token': token})
    if path == '/tesseramento' and method == 'POST':
        auth = headers.get('Authorization', '')
        token = auth[7:] if auth.startswith('Bearer ') else ''
        if token not in STATE['tokens']:
            return reply(401, {'message': 'Token non valido'})
        missing = [k for k in NEEDED if not data.get(k)]
        if missing:
            return reply(422, {'message': 'Campi mancanti: ' + ','.join(missing)})
        STATE['count'] += 1
        card = 'CRS%06d' % STATE['count']
        STATE['registrations'].append(dict(data, codice_tessera=card, utente=STATE['tokens'][token]))
        return reply(200, {'codice_tessera': card})
    return reply(404, {'message': 'operazione sconosciuta'})
