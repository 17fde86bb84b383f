# Stand-in for the warehouse data API (api.warehouse.example) and file server (data.warehouse.example):
# serves, on 127.0.0.1, the enterprise/catalog data found in the folder it is given.
#
# usage: python3 dataserver.py DATA_FOLDER [PORT]      (PORT 0 or none: a free port; the first line printed
#                                                       is "listening on http://127.0.0.1:PORT")
# DATA_FOLDER/software.json             {"version": "...", "download_url": "...",
#                                        "deprecated": {"<version>": {"message": "...", "date": "..."}}}
# DATA_FOLDER/<entid>/enterprise.json   {"ENT_CODE", "ENT_NAME", "HasImages".."HasMaterials", "URL", "DISABLE", "VER"}
# DATA_FOLDER/<entid>/Catalogs/<catid>.db   catalog database (CAT_INFO, CAT_DESC, CAT_LANG, PRICE_LIST, ENT_INFO)
# DATA_FOLDER/<entid>/<any other file>  the enterprise's data set
#
# API:   GET /datawarehouse/<name>.php?key=K  name = pingDatabase, getEnterprises, getCatalogs, getDataVersions,
#        getSoftwareVersion, checkDeprecation (&version=V); GET /health
# files: GET|HEAD /[dev/]data/<entid>/<64 hex>/Catalogs/<catid>.zip   (zip holding <catid>.db)
#        GET|HEAD /[dev/]data/<entid>/<64 hex>/manifest.xml          (data set: filename, path, checksum, filesize)
#        GET|HEAD /[dev/]data/<entid>/<64 hex>/<path of a data file>
import hashlib, io, json, os, re, sqlite3, sys, zipfile
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlparse, parse_qs, unquote
from xml.sax.saxutils import escape

ROOT = ""
ENT_FIELDS = ["ENT_CODE", "ENT_NAME", "HasImages", "HasFiles", "HasLayers", "HasSymbols", "HasSwatches",
              "HasMaterials", "URL", "DISABLE"]
FILE_RE = re.compile(r"^/(?:dev/)?data/(\d+)/[0-9a-fA-F]{64}/(.+)$")


def read_json(path, default):
    if not os.path.isfile(path):
        return default
    with open(path, encoding="utf-8") as f:
        return json.load(f)


def enterprises():
    ids = sorted((d for d in os.listdir(ROOT) if d.isdigit() and os.path.isdir(os.path.join(ROOT, d))), key=int)
    return [(int(d), read_json(os.path.join(ROOT, d, "enterprise.json"), {})) for d in ids]


def catalogs():
    rows = []
    for entid, _ in enterprises():
        folder = os.path.join(ROOT, str(entid), "Catalogs")
        for name in sorted(os.listdir(folder)) if os.path.isdir(folder) else []:
            if not name.endswith(".db"):
                continue
            con = sqlite3.connect(os.path.join(folder, name))
            con.row_factory = sqlite3.Row
            for r in con.execute("SELECT * FROM CAT_INFO"):
                d = con.execute("SELECT CAT_NAME FROM CAT_DESC WHERE CAT_ID=? ORDER BY LANG_ID", (r["CAT_ID"],)).fetchone()
                rows.append({"CAT_ID": r["CAT_ID"], "CAT_CODE": r["CAT_CODE"], "CAT_NAME": d[0] if d else "",
                             "VER": str(r["VER"]), "START_DATE": str(r["START_DATE"]), "END_DATE": str(r["END_DATE"]),
                             "ORIGIN_CAT_ID": r["ORIGIN_CAT_ID"], "ENT_ID": r["ENT_ID"], "DISABLE": r["DISABLE"]})
            con.close()
    return rows


def data_files(entid):
    """The data set of an enterprise: every file in its folder but enterprise.json and Catalogs/."""
    base = os.path.join(ROOT, str(entid))
    for folder, dirs, files in os.walk(base):
        if folder == base:
            dirs[:] = [d for d in dirs if d != "Catalogs"]
        for name in sorted(files):
            rel = os.path.relpath(os.path.join(folder, name), base).replace(os.sep, "/")
            if rel != "enterprise.json":
                yield rel


def manifest(entid, prefix):
    ent = read_json(os.path.join(ROOT, str(entid), "enterprise.json"), {})
    out = ["<?xml version=\"1.0\" encoding=\"utf-8\"?>", "<enterprise>", f"<id>{entid}</id>",
           f"<version>{escape(str(ent.get('VER', '')))}</version>", "<files>"]
    for rel in data_files(entid):
        full = os.path.join(ROOT, str(entid), rel)
        with open(full, "rb") as f:
            md5 = hashlib.md5(f.read()).hexdigest().upper()
        folder = "\\".join([str(entid)] + rel.split("/")[:-1])
        out.append(f"<file><filename>{escape(prefix + rel)}</filename><path>{escape(folder)}</path>"
                   f"<checksum>{md5}</checksum><filesize>{os.path.getsize(full)}</filesize></file>")
    out += ["</files>", "</enterprise>"]
    return "\n".join(out).encode("utf-8")


def api(name, query):
    software = read_json(os.path.join(ROOT, "software.json"), {})
    if name == "pingDatabase":
        return {"ping_successful": True}
    if name == "getEnterprises":
        return [dict({"ID": i}, **{k: e.get(k, 0 if k.startswith("Has") or k == "DISABLE" else "") for k in ENT_FIELDS})
                for i, e in enterprises()]
    if name == "getCatalogs":
        return catalogs()
    if name == "getDataVersions":
        return [{"ENT_ID": i, "VER": str(e["VER"])} for i, e in enterprises() if "VER" in e]
    if name == "getSoftwareVersion":
        return {"version": software.get("version", "")}
    if name == "checkDeprecation":
        version = query.get("version", [""])[0]
        dep = software.get("deprecated", {}).get(version)
        return {"deprecated": dep is not None, "version": version, "message": (dep or {}).get("message", ""),
                "deprecation_date": (dep or {}).get("date", ""), "latest_version": software.get("version", ""),
                "download_url": software.get("download_url", "")}
    return None


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"  # keeps each connection open: every answer has a Content-Length

    def answer(self, code, body, ctype="application/octet-stream", head=False):
        self.send_response(code)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        if not head:
            self.wfile.write(body)

    def handle_any(self, head):
        url = urlparse(self.path)
        path = unquote(url.path)
        if path == "/health":
            return self.answer(200, b"OK", "text/plain", head)
        m = re.match(r"^/datawarehouse/(\w+)\.php$", path)
        if m:
            query = parse_qs(url.query)
            if not query.get("key", [""])[0]:
                return self.answer(403, b'{"error":"key required"}', "application/json", head)
            result = api(m.group(1), query)
            if result is None:
                return self.answer(404, b'{"error":"unknown call"}', "application/json", head)
            return self.answer(200, json.dumps(result).encode("utf-8"), "application/json", head)
        m = FILE_RE.match(path)
        if m:
            entid, rel = m.group(1), m.group(2)
            prefix = path[1:len(path) - len(rel)]
            cat = re.match(r"^Catalogs/(\d+)\.zip$", rel)
            if cat:
                db = os.path.join(ROOT, entid, "Catalogs", cat.group(1) + ".db")
                if os.path.isfile(db):
                    buf = io.BytesIO()
                    with zipfile.ZipFile(buf, "w", zipfile.ZIP_DEFLATED) as z:
                        z.write(db, cat.group(1) + ".db")
                    return self.answer(200, buf.getvalue(), "application/zip", head)
            elif not os.path.isdir(os.path.join(ROOT, entid)):
                pass
            elif rel == "manifest.xml":
                return self.answer(200, manifest(entid, prefix), "application/xml", head)
            elif rel in set(data_files(entid)):
                with open(os.path.join(ROOT, entid, rel), "rb") as f:
                    return self.answer(200, f.read(), "application/octet-stream", head)
        return self.answer(404, b"not found", "text/plain", head)

    def do_GET(self):
        self.handle_any(False)

    def do_HEAD(self):
        self.handle_any(True)

    def log_message(self, fmt, *args):
        pass


if __name__ == "__main__":
    ROOT = os.path.abspath(sys.argv[1])
    server = ThreadingHTTPServer(("127.0.0.1", int(sys.argv[2]) if len(sys.argv) > 2 else 0), Handler)
    print(f"listening on http://127.0.0.1:{server.server_address[1]}", flush=True)
    server.serve_forever()
