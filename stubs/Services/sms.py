"""Stand-in for the SMS gateway of 013_WcfAldelix2022 (appSetting smsGatewayUrl = http://127.0.0.1:18000/sms/Trend).
GET /sms/Trend/CREDITS?login=&password=  -> "OK;GP|<login>|<credit>"  (credit of that login, 0 until set)
GET /sms/Trend/SENDSMS?login=&password=&message_type=&recipient=&message=&sender=
    -> "OK|<order id>" and the message is kept, one credit used; "KO|<code>|<text>" when the login has no credit.
GET /sms/credit?login=&credit=  (for tests) sets the credit of a login.
STATE: credits {login: n}, messages [{order, login, sender, recipient, type, message}]."""
PREFIX = '/sms'
STATE = {'credits': {}, 'messages': []}


def handle(method, path, query, headers, body):
    login = query.get('login', '')
    p = path.lower()
    if p == '/credit':
        STATE['credits'][login] = int(query.get('credit', '0'))
        return 200, 'text/plain', 'OK'
    if p.endswith('/credits'):
        return 200, 'text/plain', 'OK;GP|%s|%d' % (login, STATE['credits'].get(login, 0))
    if p.endswith('/sendsms'):
        credit = STATE['credits'].get(login, 0)
        if credit <= 0:
            return 200, 'text/plain', 'KO|10|Credito+insufficiente'
        STATE['credits'][login] = credit - 1
        order = 'ORD%06d' % (len(STATE['messages']) + 1)
        STATE['messages'].append({'order': order, 'login': login, 'sender': query.get('sender', ''),
                                  'recipient': query.get('recipient', ''), 'type': query.get('message_type', ''),
                                  'message': query.get('message', '')})
        return 200, 'text/plain', 'OK|' + order
    return 404, 'text/plain', 'KO|404|unknown'
