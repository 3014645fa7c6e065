#!/usr/bin/env python3
"""Stand-in for the ShareFile REST service (https://<subdomain>.sf-api.com/sf/v3 and its OAuth token endpoint)
that the cloud library's Sharefile component and its client ItemSyncClient call: ShareFile can't be had here,
so this small server does the work on a local folder (--data), on 127.0.0.1.

An item's id is "home" (also "root", "top") for the data folder itself, else "fo"/"fi" (folder/file) and the
hex of its path below the data folder.
Requests:
  POST /oauth/token                           grant_type=password|refresh_token|authorization_code
                                              -> {"access_token", "refresh_token", "token_type", "expires_in", ...}
  every /sf/v3 call needs "Authorization: Bearer <access_token>" (else 401):
  GET    /sf/v3/Items(id)                     -> the item
  GET    /sf/v3/Items/ByPath?path=/a/b        -> the item at that path
  GET    /sf/v3/Items(id)/Children            -> {"odata.count", "value": [items]}
  POST   /sf/v3/Items(id)/Folder              {"Name": ...}           -> the new folder
  POST   /sf/v3/Items(id)/Upload?fileName=F[&overwrite=true]          -> {"ChunkUri": .../upload/<token>}
  POST   <ChunkUri>[?fmt=json]                the file's bytes (raw body) -> {"error": false, "value": [{"id", ...}]};
                                              resumable: one chunk a call at byteOffset=N, the last with finish=true
  GET    /sf/v3/Items(id)/Download            -> the file's bytes
  DELETE /sf/v3/Items(id)                     -> 204
Start: python3 sharefile_server.py [--port 0] [--data DIR]; it prints its base URL (".../sf/v3") on the first line.
"""
import argparse, datetime, json, os, secrets, shutil, sys, tempfile, threading
from http.server import ThreadingHTTPServer, BaseHTTPRequestHandler
from urllib.parse import urlsplit, parse_qs, unquote

lock = threading.Lock()
tokens = set()
uploads = {}  # upload token -> (folder path, file name, overwrite)


def rel_of(item_id):
    """The path below DATA of an item id, or None."""
    if item_id.lower() in ("home", "root", "top"):
        return ""
    try:
        rel = bytes.fromhex(item_id[2:]).decode("utf-8")
    except ValueError:
        return None
    full = os.path.normpath(os.path.join(DATA, rel))
    return rel if full.startswith(DATA) and os.path.exists(full) else None


def item(rel):
    full = os.path.join(DATA, rel)
    folder = os.path.isdir(full)
    item_id = "home" if rel == "" else ("fo" if folder else "fi") + rel.encode("utf-8").hex()
    parent = os.path.dirname(rel)
    created = datetime.datetime.utcfromtimestamp(os.path.getmtime(full)).strftime("%Y-%m-%dT%H:%M:%S.%fZ")
    return {"odata.type": "ShareFile.Api.Models." + ("Folder" if folder else "File"), "Id": item_id, "id": item_id,
            "Name": os.path.basename(rel), "FileName": os.path.basename(rel), "path": "/" + rel.replace(os.sep, "/"),
            "FileSizeBytes": 0 if folder else os.path.getsize(full), "CreationDate": created,
            "CreatorFirstName": "", "CreatorLastName": "", "Description": "",
            "Parent": {"Id": None if rel == "" else ("home" if parent == "" else "fo" + parent.encode("utf-8").hex())}}


class Handler(BaseHTTPRequestHandler):
    def answer(self, code, body=None, ctype="application/json"):
        data = b"" if body is None else (body if isinstance(body, bytes) else json.dumps(body).encode("utf-8"))
        self.send_response(code)
        if code != 204:
            self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def error(self, code, message):
        self.answer(code, {"code": str(code), "message": {"lang": "en-US", "value": message}})

    def body(self):
        return self.rfile.read(int(self.headers.get("Content-Length") or 0))

    def route(self, method):
        url = urlsplit(self.path)
        query = {k: v[-1] for k, v in parse_qs(url.query).items()}
        path = unquote(url.path)
        if method == "POST" and path == "/oauth/token":
            return self.token()
        if method == "POST" and path.startswith("/upload/"):
            return self.upload(path[len("/upload/"):], query)
        if not path.startswith("/sf/v3/"):
            return self.error(404, "No such resource")
        auth = self.headers.get("Authorization", "")
        if not (auth.startswith("Bearer ") and auth[7:] in tokens):
            return self.error(401, "Unauthorized")
        path = path[len("/sf/v3"):]
        if path == "/Items/ByPath" and method == "GET":
            rel = os.path.normpath(query.get("path", "").strip("/") or ".").lstrip(".")
            if rel.startswith(os.sep) or not os.path.exists(os.path.join(DATA, rel)):
                return self.error(404, "Item not found")
            return self.answer(200, item(rel))
        if not path.startswith("/Items(") or ")" not in path:
            return self.error(404, "No such resource")
        item_id, rest = path[len("/Items("):].split(")", 1)
        rel = rel_of(item_id)
        if rel is None:
            return self.error(404, "Item not found")
        full = os.path.join(DATA, rel)
        with lock:
            if rest == "" and method == "GET":
                return self.answer(200, item(rel))
            if rest == "" and method == "DELETE":
                if rel == "":
                    return self.error(400, "The home folder can't be deleted")
                shutil.rmtree(full) if os.path.isdir(full) else os.remove(full)
                return self.answer(204)
            if rest == "/Children" and method == "GET" and os.path.isdir(full):
                value = [item(os.path.join(rel, n)) for n in sorted(os.listdir(full)) if not n.startswith(".upload-")]
                return self.answer(200, {"odata.count": len(value), "value": value})
            if rest == "/Folder" and method == "POST" and os.path.isdir(full):
                name = os.path.basename(json.loads(self.body() or b"{}").get("Name", ""))
                if not name:
                    return self.error(400, "Name is required")
                os.makedirs(os.path.join(full, name), exist_ok=True)
                return self.answer(200, item(os.path.join(rel, name)))
            if rest == "/Upload" and method == "POST" and os.path.isdir(full):
                name = os.path.basename(query.get("fileName", ""))
                if not name:
                    return self.error(400, "fileName is required")
                token = secrets.token_hex(8)
                uploads[token] = (rel, name, query.get("overwrite", "false").lower() == "true")
                host = self.headers.get("Host", "%s:%d" % self.server.server_address)
                return self.answer(200, {"Method": "Standard", "ChunkUri": "http://%s/upload/%s" % (host, token)})
            if rest == "/Download" and method == "GET" and os.path.isfile(full):
                with open(full, "rb") as f:
                    return self.answer(200, f.read(), "application/octet-stream")
        self.error(404, "No such resource")

    def token(self):
        form = {k: v[-1] for k, v in parse_qs(self.body().decode("utf-8")).items()}
        grant = form.get("grant_type", "")
        if grant == "refresh_token" and form.get("refresh_token") not in tokens:
            return self.error(400, "invalid_grant")
        if grant not in ("password", "refresh_token", "authorization_code"):
            return self.error(400, "unsupported_grant_type")
        access, refresh = secrets.token_hex(16), secrets.token_hex(16)
        tokens.update((access, refresh))
        host = self.headers.get("Host", "127.0.0.1")
        self.answer(200, {"access_token": access, "refresh_token": refresh, "token_type": "bearer", "expires_in": 28800,
                          "appcp": host, "apicp": host, "subdomain": "local"})

    def upload(self, token, query):
        """One-shot upload, or a resumable one in chunks (byteOffset, finish=true on the last)."""
        with lock:
            target = uploads.get(token)
            if target is None:
                return self.error(404, "Unknown upload")
            rel, name, overwrite = target
            part = os.path.join(DATA, ".upload-" + token)
            with open(part, "r+b" if os.path.exists(part) else "wb") as f:
                f.seek(int(query.get("byteOffset", "0")))
                f.write(self.body())
            if "finish" in query and query["finish"].lower() != "true":
                return self.answer(200, {"error": False, "value": []})
            del uploads[token]
            path = os.path.join(DATA, rel, name)
            if os.path.exists(path) and not overwrite:
                stem, ext = os.path.splitext(name)
                n = 1
                while os.path.exists(os.path.join(DATA, rel, "%s (%d)%s" % (stem, n, ext))):
                    n += 1
                path = os.path.join(DATA, rel, "%s (%d)%s" % (stem, n, ext))
            os.replace(part, path)
            new = item(os.path.relpath(path, DATA))
            self.answer(200, {"error": False, "value": [{"id": new["Id"], "filename": new["Name"], "size": new["FileSizeBytes"]}]})

    def do_GET(self): self.route("GET")
    def do_POST(self): self.route("POST")
    def do_DELETE(self): self.route("DELETE")
    def log_message(self, *args): pass


if __name__ == "__main__":
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, default=0)
    p.add_argument("--data", default=os.path.join(tempfile.gettempdir(), "sharefile"))
    a = p.parse_args()
    DATA = os.path.realpath(a.data)
    os.makedirs(DATA, exist_ok=True)
    server = ThreadingHTTPServer(("127.0.0.1", a.port), Handler)
    print("http://127.0.0.1:%d/sf/v3" % server.server_address[1], flush=True)
    server.serve_forever()
