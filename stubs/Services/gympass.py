"""Stand-in for the Gympass check-in validation API that 012_WcfBrineTec calls (setting URL_Gympass, e.g.
http://127.0.0.1:18000/gympass/): POST <URL>/validate with headers X-Api-Key and X-Gym-Id and the body
{"gympass_id": "..."}. It validates only the check-ins it was told about: a test first registers one with
POST /gympass/checkins {"gympass_id": "...", "gym_id": "..."}. The reply always has "metadata": {"errors": n} and an
"errors" list: 0 errors for a registered, not yet validated check-in at that gym (then marked validated);
"checkin.already.validated" the second time; "checkin.not.found" for an id it was not told about; a missing API key
gets "authentication.failed". STATE['checkins'] keeps the registered check-ins, STATE['requests'] every validate call."""
import datetime, json

PREFIX = '/gympass'
STATE = {'checkins': [], 'requests': []}


def reply(errors):
    return 200, 'application/json', json.dumps({'metadata': {'errors': len(errors)}, 'errors': errors})


def handle(method, path, query, headers, body):
    try:
        data = json.loads(body or b'{}')
    except ValueError:
        data = {}
    if method == 'POST' and path.rstrip('/') == '/checkins':
        STATE['checkins'].append({'gympass_id': str(data.get('gympass_id', '')), 'gym_id': str(data.get('gym_id', '')),
                                  'validated': None})
        return 201, 'application/json', json.dumps({'registered': data.get('gympass_id')})
    if method != 'POST' or path.rstrip('/') != '/validate':
        return 404, 'application/json', json.dumps({'errors': [{'key': 'route.not.found', 'message': path}]})
    gid, gym, key = str(data.get('gympass_id', '')), headers.get('X-Gym-Id', ''), headers.get('X-Api-Key', '')
    STATE['requests'].append({'gympass_id': gid, 'gym_id': gym, 'api_key': key,
                              'time': datetime.datetime.now().isoformat(timespec='seconds')})
    if not key:
        return reply([{'key': 'authentication.failed', 'message': 'missing X-Api-Key'}])
    for c in STATE['checkins']:
        if c['gympass_id'] == gid and c['gym_id'] == gym:
            if c['validated']:
                return reply([{'key': 'checkin.already.validated', 'message': 'check-in already validated'}])
            c['validated'] = datetime.datetime.now().isoformat(timespec='seconds')
            return reply([])
    return reply([{'key': 'checkin.not.found', 'message': 'no check-in for this user at this gym'}])
