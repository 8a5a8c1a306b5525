# Stands in for Solr: the select and update requests of SolrnetSearch(ForOPAC), documents kept in memory per core.
import json, re, sys, fnmatch, threading
from http.server import ThreadingHTTPServer, BaseHTTPRequestHandler
from urllib.parse import urlparse, parse_qs

CORES = {}  # core -> {id: doc}
LOCK = threading.Lock()
TOKEN = re.compile(r'\(|\)|"(?:[^"\\]|\\.)*"|(?:[^\s()"\\]|\\.)+')
SPLIT = re.compile(r'[\s,.;:/()\[\]"\'!?\-]+')
# string fields match whole values, as they do in Solr; the other fields match words, any case
STRING_FIELDS = {'id', 'doctype', 'userid', 'recentid', 'tag', 'bibid', 'mattype', 'language', 'pubyear', 'location'}


def unescape(s):
    return re.sub(r'\\(.)', r'\1', s)


def values(doc, field):
    v = doc.get(field)
    if v is None:
        return []
    return [str(x) for x in (v if isinstance(v, list) else [v])]


def match_value(doc, field, word, phrase):
    fields = [k for k in doc if k != '_version_'] if field in ('*', '', None) else [field]
    for f in fields:
        for v in values(doc, f):
            if f in STRING_FIELDS:
                if fnmatch.fnmatchcase(v, word):
                    return True
                continue
            v, word = v.lower(), word.lower()
            if word == '*' or v == word or (phrase and word in v):
                return True
            if not phrase and any(fnmatch.fnmatchcase(t, word) for t in SPLIT.split(v) if t):
                return True
    return False


class Parser:
    def __init__(self, q):
        self.toks = TOKEN.findall(q or '*:*')
        self.i = 0

    def peek(self):
        return self.toks[self.i] if self.i < len(self.toks) else None

    def next(self):
        t = self.peek()
        self.i += 1
        return t

    def expr(self, field):
        # a list of (op, predicate); AND binds tighter than OR
        ors, ands = [], []
        op = None
        while self.peek() not in (None, ')'):
            t = self.peek()
            if t in ('AND', 'OR', '&&', '||'):
                op = 'OR' if t in ('OR', '||') else 'AND'
                self.next()
                continue
            p = self.term(field)
            if op == 'OR' and ands:
                ors.append(ands)
                ands = []
            ands.append(p)
            op = None
        if ands:
            ors.append(ands)
        return lambda d: any(all(p(d) for p in a) for a in ors) if ors else True

    def term(self, field):
        t = self.next()
        if t in ('NOT', '-'):
            p = self.term(field)
            return lambda d: not p(d)
        if t == '(':
            p = self.expr(field)
            self.next()
            return p
        m = re.match(r'((?:[^:\\]|\\.)*):(.*)$', t)
        if m and not t.startswith('"'):
            f, rest = unescape(m.group(1)), m.group(2)
            if rest == '':
                return self.term(f)
            t, field = rest, f
        if t.startswith('"'):
            w = unescape(t[1:-1])
            return lambda d: match_value(d, field, w, True)
        w = unescape(t)
        return lambda d: match_value(d, field, w, False)


def sort_key(spec):
    keys = []
    for part in [p.strip() for p in spec.split(',') if p.strip()]:
        f, _, dirn = part.partition(' ')
        keys.append((f, dirn.strip().lower() == 'desc'))
    return keys


def do_sort(docs, spec):
    for f, desc in reversed(sort_key(spec)):
        if f == 'score':
            continue
        def key(d, f=f):
            v = values(d, f)
            if not v:
                return (1, 0, '')
            try:
                return (0, float(v[0]), '')
            except ValueError:
                return (0, 0, v[0].lower())
        present = [d for d in docs if values(d, f)]
        missing = [d for d in docs if not values(d, f)]
        docs = sorted(present, key=key, reverse=desc) + missing
    return docs


def select(core, params):
    one = lambda k, dflt: params.get(k, [dflt])[0]
    docs = list(CORES.get(core, {}).values())
    pred = Parser(one('q', '*:*')).expr(None)
    hits = [d for d in docs if pred(d)]
    for fq in params.get('fq', []):
        p = Parser(fq).expr(None)
        hits = [d for d in hits if p(d)]
    hits = do_sort(hits, one('sort', ''))
    start, rows = int(one('start', '0')), int(one('rows', '10'))
    fl = [f.strip() for f in one('fl', '').split(',') if f.strip() and f.strip() != '*']
    page = [{k: v for k, v in d.items() if not fl or k in fl} for d in hits[start:start + rows]]
    out = {'responseHeader': {'status': 0}, 'response': {'numFound': len(hits), 'start': start, 'docs': page}}
    if one('facet', 'false') == 'true':
        mincount, limit = int(one('facet.mincount', '0')), int(one('facet.limit', '100'))
        ff = {}
        for f in params.get('facet.field', []):
            counts = {}
            for d in (docs if mincount == 0 else []):
                for v in values(d, f):
                    counts.setdefault(v, 0)
            for d in hits:
                for v in values(d, f):
                    counts[v] = counts.get(v, 0) + 1
            items = sorted([c for c in counts.items() if c[1] >= mincount], key=lambda c: (-c[1], c[0]))
            ff[f] = [x for c in (items[:limit] if limit >= 0 else items) for x in c]
        out['facet_counts'] = {'facet_queries': {}, 'facet_fields': ff}
    return out


def update(core, body):
    store = CORES.setdefault(core, {})
    cmds = body if isinstance(body, list) else [body]
    for c in cmds:
        if 'delete' in c or 'add' in c:
            dl = c.get('delete')
            for x in (dl if isinstance(dl, list) else [dl] if dl is not None else []):
                if isinstance(x, dict) and 'query' in x:
                    p = Parser(x['query']).expr(None)
                    for k in [k for k, d in store.items() if p(d)]:
                        del store[k]
                else:
                    store.pop(str(x['id'] if isinstance(x, dict) else x), None)
            if 'add' in c:
                store[str(c['add']['doc']['id'])] = c['add']['doc']
        else:
            store[str(c['id'])] = c
    return {'responseHeader': {'status': 0}}


class Handler(BaseHTTPRequestHandler):
    def answer(self, code, obj):
        data = json.dumps(obj, ensure_ascii=False).encode('utf-8')
        self.send_response(code)
        self.send_header('Content-Type', 'application/json; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def route(self, body):
        u = urlparse(self.path)
        m = re.match(r'^/solr/([^/]+)/(select|update)(?:/json)?/?$', u.path)
        if not m:
            return self.answer(404, {'error': {'msg': 'not found', 'code': 404}})
        params = parse_qs(u.query, keep_blank_values=True)
        if body and m.group(2) == 'select':
            params.update(parse_qs(body.decode('utf-8'), keep_blank_values=True))
        try:
            with LOCK:
                if m.group(2) == 'select':
                    return self.answer(200, select(m.group(1), params))
                return self.answer(200, update(m.group(1), json.loads(body.decode('utf-8') or '[]')))
        except Exception as e:
            return self.answer(400, {'responseHeader': {'status': 400}, 'error': {'msg': str(e), 'code': 400}})

    def do_GET(self):
        self.route(b'')

    def do_POST(self):
        self.route(self.rfile.read(int(self.headers.get('Content-Length') or 0)))

    def log_message(self, *a):
        pass


if __name__ == '__main__':
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 8983
    ThreadingHTTPServer(('127.0.0.1', port), Handler).serve_forever()
