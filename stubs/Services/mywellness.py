"""Stand-in for the fitness cloud platform's third-party REST API that 002_SoldeRel calls (11 POST operations under
{BaseURL}/{FacilityURL}/...). It keeps, per facility URL, the sign-in credentials, the session tokens it issued, the
facility users (profile, photo, notes, assigned staff, membership), the staff members and the visits it was sent; and,
across the facilities of its base URL, one platform user (userId, permanent token) per externalId, which every facility
that creates that externalId gets as its facility user.
Errors follow the platform's protocol: HTTP 200 with {"status":"error","errors":[{"errorCode","errorMessage"}]}.
Tests read everything from <run>/services/mywellness.json."""
import json, re, uuid

PREFIX = '/mywellness'
STATE = {'facilities': {}, 'users': {}}

ROLES = ('a4e71fa1-dbd3-415e-a95d-368b52750f49', 'af2cbea8-388e-4eac-a12a-1ae6fd43f8c0')
VISIT_DATE = re.compile(r'^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2} [+-]\d{2}:\d{2}$')


def _reply(obj):
    return 200, 'application/json', json.dumps(obj)


def _error(code, message=None):
    return _reply({'status': 'error', 'errors': [{'errorCode': code, 'errorMessage': message or code}]})


def _ok(token, data):
    return _reply({'status': 'ok', 'token': token, 'data': data})


def _new_id():
    return str(uuid.uuid4())


def _ci(body):
    """The body's keys without regard to case (the client mixes camelCase and PascalCase)."""
    return {k.lower(): v for k, v in body.items()}


def _sign_in(fac_url, body, headers):
    b = _ci(body)
    cred = {'username': b.get('username'), 'password': b.get('password'), 'apiKey': b.get('apikey')}
    if not cred['username'] or not cred['password'] or not cred['apiKey']:
        return _error('InvalidCredentials', 'Missing credentials')
    if headers.get('X-MWAPPS-APIKEY') != cred['apiKey']:
        return _error('InvalidApiKey', 'Api key not valid')
    fac = STATE['facilities'].get(fac_url)
    if fac is None:
        fac = STATE['facilities'][fac_url] = {'url': fac_url, 'id': _new_id(), 'credentials': cred, 'tokens': [],
                                              'users': {}, 'staff': {}, 'visits': []}
    elif fac['credentials'] != cred:
        return _error('InvalidCredentials', 'Username or password not valid')
    token = uuid.uuid4().hex
    fac['tokens'].append(token)
    return _ok(token, {'facilities': [{'id': fac['id'], 'url': fac_url}]})


def _user_view(u):
    return {'id': u['facilityUserId'], 'hasMembership': bool(u['membership'] and u['membership']['active']),
            'user': {'id': u['userId'], 'firstName': u['firstName'], 'lastName': u['lastName'],
                     'dateOfBirth': u['dateOfBirth'], 'gender': u['gender'], 'email': u.get('email')},
            'facilityData': {'externalId': u['externalId'], 'assignedStaffs': u['assignedStaffs']}}


def _staff_view(s):
    return {'staffId': s['staffId'], 'firstName': s['firstName'], 'lastName': s['lastName'], 'gender': s['gender'],
            'dateOfBirth': s['dateOfBirth'], 'email': s['email'], 'roles': [{'id': s['role']}]}


def handle(method, path, query, headers, body):
    if method != 'POST':
        return 405, 'text/plain', 'POST only'
    try:
        body = json.loads(body.decode('utf-8') or '{}')
    except ValueError:
        return 400, 'text/plain', 'body is not JSON'
    if not isinstance(body, dict):
        return 400, 'text/plain', 'body is not a JSON object'
    parts = path.lstrip('/').split('/')  # an empty segment (core/facilityuser//update) is an id that matches nothing
    if len(parts) < 4:
        return 404, 'text/plain', 'no such operation'
    fac_url, area, op = parts[0].lower(), '/'.join(parts[1:3]).lower(), parts[-1].lower()

    if parts[1].lower() == 'application' and op == 'accessintegration':
        return _sign_in(fac_url, body, headers)

    fac = STATE['facilities'].get(fac_url)
    token = body.get('token')
    if fac is None or token not in fac['tokens']:
        return _error('TokenNotValid', 'Token not valid')
    if headers.get('X-MWAPPS-APIKEY') != fac['credentials']['apiKey']:
        return _error('InvalidApiKey', 'Api key not valid')
    if len(parts) != 5:
        return 404, 'text/plain', 'no such operation'
    key = parts[3]
    b = _ci(body)

    if area == 'core/facility':
        if key.lower() != fac['id']:
            return _error('FacilityNotFound')
        if op == 'createfacilityuserfromthirdparty':
            ext = b.get('externalid')
            if not ext or not b.get('firstname') or not b.get('lastname'):
                return _error('MissingRequiredFields', 'externalId, firstName and lastName are required')
            if any(u['externalId'] == ext for u in fac['users'].values()):
                return _reply({'status': 'ok', 'token': token, 'data': {
                    'result': 'ExternalIdAlreadyUsed', 'message': 'The external id ' + ext + ' is already used'}})
            p = STATE['users'].setdefault(ext, {'userId': _new_id(), 'permanentToken': uuid.uuid4().hex + uuid.uuid4().hex})
            u = {'facilityUserId': _new_id(), 'userId': p['userId'], 'permanentToken': p['permanentToken'],
                 'externalId': ext, 'firstName': b.get('firstname'), 'lastName': b.get('lastname'),
                 'dateOfBirth': b.get('dateofbirth'), 'gender': b.get('gender'), 'assignedStaffs': [],
                 'membership': None}
            fac['users'][u['facilityUserId']] = u
            return _ok(token, {'result': 'UserCreated', 'userId': u['userId'], 'facilityUserId': u['facilityUserId'],
                               'permanentToken': u['permanentToken']})
        if op == 'getfacilityuserfrompermanenttoken':
            for u in fac['users'].values():
                if u['permanentToken'] == b.get('permanenttoken'):
                    return _ok(token, {'userId': u['userId'], 'facilityUserId': u['facilityUserId']})
            return _error('UserNotFound')
        if op == 'staffs':
            return _ok(token, [_staff_view(s) for s in fac['staff'].values()])
        if op == 'createstaffmember':
            role = (b.get('role') or '').lower()
            if role not in ROLES or not b.get('firstname') or not b.get('lastname'):
                return _error('MissingRequiredFields', 'role, firstName and lastName are required')
            email = (b.get('email') or '').lower()
            for s in fac['staff'].values():
                if email and (s['email'] or '').lower() == email:
                    return _ok(token, {'result': 'StaffMemberAlreadyCreated', 'staffId': s['staffId'],
                                       'errorMessage': 'A staff member with this e-mail already exists'})
            s = {'staffId': _new_id(), 'role': role, 'firstName': b.get('firstname'), 'lastName': b.get('lastname'),
                 'gender': b.get('gender'), 'dateOfBirth': b.get('dateofbirth'), 'email': b.get('email')}
            fac['staff'][s['staffId']] = s
            return _ok(token, {'result': 'StaffMemberCreated', 'staffId': s['staffId']})

    elif area == 'core/facilityuser':
        u = fac['users'].get(key.lower())
        if u is None:
            return _error('UserNotFound')
        if op == 'details':
            return _ok(token, _user_view(u))
        if op == 'update':
            staffs = []
            for a in b.get('assignedstaffs') or []:
                a = _ci(a)
                if (a.get('staffid') or '').lower() not in fac['staff']:
                    return _error('StaffNotFound')
                staffs.append({'staffId': a['staffid'].lower(), 'roleId': (a.get('roleid') or '').lower()})
            for name in ('gender', 'address1', 'email', 'zipCode', 'city', 'stateProvince', 'phoneNumber',
                         'mobilePhoneNumber', 'pictureContent', 'notes'):
                if name.lower() in b:
                    u[name] = b[name.lower()]
            if 'birthdate' in b:
                u['dateOfBirth'] = b['birthdate']
            u['assignedStaffs'] = staffs
            return _ok(token, {'id': u['facilityUserId']})
        if op == 'delete':
            del fac['users'][u['facilityUserId']]
            return _ok(token, {'id': u['facilityUserId']})
        if op == 'savemembership':
            operation = b.get('operation')
            m = u['membership']
            active = bool(m and m['active'])
            if operation == 'Subscribe':
                if active:
                    return _error('MembershipAlreadyActive')
            elif operation in ('Update', 'UnSubscribe'):
                if not active:
                    return _error('MembershipNotFound')
            else:
                return _error('OperationNotValid')
            u['membership'] = {'active': operation != 'UnSubscribe', 'operation': operation,
                               'startOn': b.get('starton', m and m['startOn']),
                               'expiresOn': b.get('expireson', m and m['expiresOn']),
                               'memberSince': b.get('membersince', m and m['memberSince']),
                               'description': b.get('description', m and m['description'])}
            return _ok(token, {'id': u['facilityUserId']})

    elif area == 'core/staff' and op == 'update':
        s = fac['staff'].get(key.lower())
        if s is None:
            return _error('StaffNotFound')
        for name in ('firstName', 'lastName', 'gender', 'email', 'address1', 'city', 'zipCode', 'stateProvince',
                     'phoneNumber', 'mobilePhoneNumber'):
            if name.lower() in b:
                s[name] = b[name.lower()]
        if 'birthdate' in b:
            s['dateOfBirth'] = b['birthdate']
        return _ok(token, {'id': s['staffId']})

    elif area == 'core/user' and op == 'visit':
        u = next((u for u in fac['users'].values() if u['userId'] == key.lower()), None)
        if u is None:
            return _error('UserNotFound')
        if not VISIT_DATE.match(b.get('visitdate') or ''):
            return _error('VisitDateNotValid')
        fac['visits'].append({'userId': u['userId'], 'facilityUserId': u['facilityUserId'],
                              'externalId': u['externalId'], 'visitDate': b['visitdate']})
        return _ok(token, {'result': 'VisitAdded'})

    return 404, 'text/plain', 'no such operation'
