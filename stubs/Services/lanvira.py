"""Stand-in for the print-queue web service Wcf_LanviRa (Service1.svc, SOAP 1.1 over basicHttpBinding) that
008_LanviRa polls. It keeps the print jobs it is given and the statuses it is sent, and serves the two operations the
program calls: GetPrintingInfo(ID_Centro, PcName) -> that centre's and PC's jobs still in status 1 (to print), in
PrintingID order; SetPrintingStatusByID(ID_Centro, PrintingStatus, IDKey, LogMsg) -> sets that job's status and message
(true when the job was found). Door for tests: POST /LanviRa/jobs with a JSON job
{"ID_Centro", "PcName", "PrintingCommand", "PrinterInfo": {...}} adds it (status 1) and answers its PrintingID;
GET /LanviRa/jobs/<id> answers the job as JSON, with every status it was sent in "History"."""
import json
import xml.etree.ElementTree as ET
from xml.sax.saxutils import escape

PREFIX = '/LanviRa'
STATE = {'jobs': []}

SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
PRINTER_FIELDS = [('PrinterAddressFtp', 's'), ('PrinterCOMPort', 'i'), ('PrinterDescription', 's'), ('PrinterNumber', 'i'),
                  ('PrinterPwdFtp', 's'), ('PrinterType', 'i'), ('PrinterUserFtp', 's'), ('PrinterWorkPath', 's')]


def member(name, value, kind):
    if value is None and kind == 's':
        return '<a:%s i:nil="true"/>' % name
    text = escape(str(value if value is not None else 0)).replace('\r', '&#xD;')
    return '<a:%s>%s</a:%s>' % (name, text, name)


def job_xml(job):
    info = job.get('PrinterInfo') or {}
    printer = ''.join(member(n, info.get(n), k) for n, k in PRINTER_FIELDS)
    return ('<a:PrintingInfoType><a:PrinterInfo>%s</a:PrinterInfo>%s%s</a:PrintingInfoType>'
            % (printer, member('PrintingCommand', job.get('PrintingCommand'), 's'), member('PrintingID', job['PrintingID'], 'i')))


def envelope(inner):
    return ('<s:Envelope xmlns:s="%s"><s:Body>%s</s:Body></s:Envelope>' % (SOAP, inner))


def fault(text):
    return 500, 'text/xml; charset=utf-8', envelope(
        '<s:Fault><faultcode>s:Client</faultcode><faultstring>%s</faultstring></s:Fault>' % escape(text))


def params(op):
    out = {}
    for child in op:
        nil = child.get('{http://www.w3.org/2001/XMLSchema-instance}nil') == 'true'
        out[child.tag.split('}')[-1]] = None if nil else (child.text or '')
    return out


def soap(body):
    try:
        op = ET.fromstring(body).find('{%s}Body' % SOAP)[0]
    except (ET.ParseError, TypeError, IndexError):
        return fault('bad SOAP request')
    name, p = op.tag.split('}')[-1], params(op)
    if name == 'GetPrintingInfo':
        jobs = sorted((j for j in STATE['jobs'] if j['Status'] == 1 and str(j['ID_Centro']) == p.get('ID_Centro')
                       and str(j['PcName']).lower() == (p.get('PcName') or '').lower()), key=lambda j: j['PrintingID'])
        return 200, 'text/xml; charset=utf-8', envelope(
            '<GetPrintingInfoResponse xmlns="http://tempuri.org/"><GetPrintingInfoResult '
            'xmlns:a="http://schemas.datacontract.org/2004/07/Wcf_LanviRa" xmlns:i="http://www.w3.org/2001/XMLSchema-instance">'
            '%s</GetPrintingInfoResult></GetPrintingInfoResponse>' % ''.join(job_xml(j) for j in jobs))
    if name == 'SetPrintingStatusByID':
        found = False
        for j in STATE['jobs']:
            if str(j['PrintingID']) == p.get('IDKey') and str(j['ID_Centro']) == p.get('ID_Centro'):
                j['Status'], j['LogMsg'] = int(p.get('PrintingStatus')), p.get('LogMsg')
                j['History'].append([j['Status'], j['LogMsg']])
                found = True
        return 200, 'text/xml; charset=utf-8', envelope(
            '<SetPrintingStatusByIDResponse xmlns="http://tempuri.org/"><SetPrintingStatusByIDResult>%s'
            '</SetPrintingStatusByIDResult></SetPrintingStatusByIDResponse>' % ('true' if found else 'false'))
    return fault('operation not served: ' + name)


def handle(method, path, query, headers, body):
    if path.lower() == '/service1.svc' and method == 'POST':
        return soap(body)
    if path == '/jobs' and method == 'POST':
        job = json.loads(body.decode('utf-8'))
        job.update(PrintingID=max([j['PrintingID'] for j in STATE['jobs']] + [0]) + 1, Status=1, LogMsg=None, History=[])
        STATE['jobs'].append(job)
        return 200, 'text/plain', str(job['PrintingID'])
    if path.startswith('/jobs/') and method == 'GET':
        for j in STATE['jobs']:
            if str(j['PrintingID']) == path[len('/jobs/'):]:
                return 200, 'application/json', json.dumps(j)
        return 404, 'text/plain', 'no such job'
    return 404, 'text/plain', 'not found'
