"""Stand-in for the type-1 sports body registration API (Impostazioni_Enti_Tesseramento.Tipo_Ente = 1) that
010_BWTesseramenti calls: GET <URL>?userid=&password=&comitato=&stagione=&operazione=&cognome=&nome=&nascita=&... with a
text reply in CRLF lines (a header line, then '<card number>,<surname>,<name>,<season>'); a refusal is a text with 'errore'.
Accounts are added by the caller: POST /uisp/accounts?userid=&password=&comitato=. Registrations are kept in STATE."""

PREFIX = '/uisp'
STATE = {'accounts': [], 'registrations': [], 'next_card': 700001}
NEEDED = ('stagione', 'operazione', 'cognome', 'nome', 'nascita', 'luogo', 'sesso', 'tipotess')


def handle(method, path, query, headers, body):
    if path == '/accounts' and method == 'POST':
        STATE['accounts'].append({k: query.get(k, '') for k in ('userid', 'password', 'comitato')})
        return 200, 'text/plain', 'ok'
    if path != '/tesseramento':
        return 404, 'text/plain', 'no such operation'
    if not any(a['userid'] == query.get('userid') and a['password'] == query.get('password') for a in STATE['accounts']):
        return 200, 'text/plain', 'errore: utente o password non validi'
    if not any(a['userid'] == query.get('userid') and a['comitato'] == query.get('comitato') for a in STATE['accounts']):
        return 200, 'text/plain', 'errore: comitato non abilitato'
    missing = [k for k in NEEDED if not query.get(k)]
    if missing:
        return 200, 'text/plain', 'errore: campi mancanti ' + ','.join(missing)
    card = str(STATE['next_card'])
    STATE['next_card'] += 1
    STATE['registrations'].append(dict(query, tessera=card))
    return 200, 'text/plain', 'tessera,cognome,nome,stagione\r\n%s,%s,%s,%s' % (card, query['cognome'], query['nome'],
                                                                             query['stagione'])
