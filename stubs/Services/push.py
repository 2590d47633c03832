"""Stand-in for the push notification service (WcfSignalPush, sendPushAldelix) that 009_RenbeTia and 013_WcfAldelix2022
call at http://<IP_Push>/WcfSignalPush/service1.svc/wbh/sendPushAldelix?UserCode=&Msg=&NomeCentro=.
Each push it accepts is kept in STATE['pushes'] (UserCode, decoded Msg, NomeCentro, time); the reply is 'status|text':
'OK|recipients: 1' for a stored push, 'OK:NO|<reason>' for one it refuses."""
import datetime

PREFIX = '/WcfSignalPush'
STATE = {'pushes': []}


def handle(method, path, query, headers, body):
    if not path.lower().endswith('/sendpushaldelix'):
        return 404, 'text/plain', 'no such operation'
    user, msg, centre = query.get('UserCode', ''), query.get('Msg', ''), query.get('NomeCentro', '')
    if not user:
        return 200, 'text/plain', 'OK:NO|UserCode mancante'
    if not msg:
        return 200, 'text/plain', 'OK:NO|Messaggio vuoto'
    STATE['pushes'].append({'UserCode': user, 'Msg': msg, 'NomeCentro': centre,
                            'time': datetime.datetime.now().isoformat(timespec='seconds')})
    return 200, 'text/plain', 'OK|recipients: 1'
