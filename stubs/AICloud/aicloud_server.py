#!/usr/bin/env python3
"""Stand-in for the AI cloud service (the REST host that AICloudAPI calls): the AI cloud can't be
had here, so this small server answers its requests from what it was given, on 127.0.0.1.

Data folder (--data, default <temp>/aicloud):
  workflows.json                     the workflows of each group: {"<group_id>": {"<workflow_id>": "<name>", ...}}
  <workflow_id>/<status>/<id>_<file> the documents of a workflow, one folder per status

Requests (POST, form fields as AICloudAPI sends them; the path's last part names the request):
  .../workflow          group_id                            -> <workflow_response> with the group's workflows
  .../documents         workflow_id [document_status]       -> <documents_response> with the documents and counts
  .../documents/upload  workflow_id, userfile               -> stores the file (status pre-processing), <xml><document_id>
  .../Savefile[?workflow_id=W]  file                        -> stores the file in W (else the first workflow given)
                                                               with status indexing, <xml><document_id>
Start: python3 aicloud_server.py [--port 8080] [--data DIR]; it prints its address on the first line (port 0: a free one).
"""
import argparse, email.parser, email.policy, json, os, re, sys, tempfile, threading
from http.server import ThreadingHTTPServer, BaseHTTPRequestHandler
from urllib.parse import urlsplit, parse_qs
from xml.sax.saxutils import escape

STATUSES = ["pre-processing", "indexing", "qa", "reject", "output", "completed"]
lock = threading.Lock()


def workflows():
    path = os.path.join(DATA, "workflows.json")
    if not os.path.exists(path):
        return {}
    with open(path, encoding="utf-8") as f:
        return json.load(f)


def documents(workflow_id):
    """(document_id, status, file path) of every stored document of the workflow."""
    docs = []
    root = os.path.join(DATA, os.path.basename(workflow_id))
    for status in sorted(os.listdir(root)) if os.path.isdir(root) else []:
        for name in sorted(os.listdir(os.path.join(root, status))):
            m = re.match(r"(\d+)_", name)
            if m:
                docs.append((m.group(1), status, os.path.join(root, status, name)))
    return sorted(docs, key=lambda d: int(d[0]))


def store(workflow_id, status, filename, content):
    with lock:
        ids = [int(d[0]) for w in os.listdir(DATA) if os.path.isdir(os.path.join(DATA, w)) for d in documents(w)]
        doc_id = str(max(ids, default=0) + 1)
        folder = os.path.join(DATA, os.path.basename(workflow_id), status)
        os.makedirs(folder, exist_ok=True)
        with open(os.path.join(folder, doc_id + "_" + re.split(r"[\\/]", filename or "upload")[-1]), "wb") as f:
            f.write(content)
    return doc_id


def pages(path):
    """Pages of a PDF (its /Type /Page objects); 1 for any other file."""
    with open(path, "rb") as f:
        n = len(re.findall(rb"/Type\s*/Page(?![a-zA-Z])", f.read()))
    return n or 1


def element(name, value):
    return "<%s>%s</%s>" % (name, escape(str(value)), name)


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        url = urlsplit(self.path)
        fields = {k: v[0] for k, v in parse_qs(url.query).items()}
        files = {}
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        ctype = self.headers.get("Content-Type", "")
        if ctype.startswith("multipart/form-data"):
            msg = email.parser.BytesParser(policy=email.policy.HTTP).parsebytes(
                b"Content-Type: " + ctype.encode() + b"\r\n\r\n" + body)
            for part in msg.iter_parts():
                name = part.get_param("name", header="content-disposition")
                if part.get_filename() is not None:
                    files[name] = (part.get_filename(), part.get_payload(decode=True))
                else:
                    fields[name] = part.get_payload(decode=True).decode("utf-8")
        else:
            fields.update({k: v[0] for k, v in parse_qs(body.decode("utf-8")).items()})
        parts = url.path.rstrip("/").lower().split("/")
        if parts[-1] == "workflow":
            group = workflows().get(fields.get("group_id", ""), {})
            xml = "<workflow_response>" + element("status", 200) + "".join(
                "<workflow>" + element("workflow_id", w) + element("workflow_name", n) + "</workflow>"
                for w, n in group.items()) + "</workflow_response>"
        elif parts[-2:] == ["documents", "upload"] or parts[-1] == "savefile":
            upload = files.get("userfile" if parts[-1] == "upload" else "file")
            workflow_id = fields.get("workflow_id") or next(iter(w for g in workflows().values() for w in g), "")
            if upload is None or workflow_id == "":
                return self.reply(400, "<xml>" + element("status", 400) + element("message", "no file or workflow") + "</xml>")
            doc_id = store(workflow_id, "pre-processing" if parts[-1] == "upload" else "indexing", *upload)
            xml = "<xml>" + element("status", 200) + element("document_id", doc_id) + "</xml>"
        elif parts[-1] == "documents":
            docs = documents(fields.get("workflow_id", ""))
            wanted = [d for d in docs if fields.get("document_status", d[1]) == d[1]]
            shown = wanted[:int(fields.get("items_per_page") or 50)]
            xml = ("<documents_response>" + element("status", 200) + element("documents_matching_query", len(wanted))
                   + "<documents_number>" + "".join(element(s, sum(1 for d in docs if d[1] == s)) for s in STATUSES)
                   + "</documents_number>" + "".join(
                       "<document>" + element("document_id", i) + element("document_status", s)
                       + element("document_name", os.path.basename(p).split("_", 1)[1])
                       + element("number_of_pages", pages(p)) + element("classification_class", "") + "</document>"
                       for i, s, p in shown) + "</documents_response>")
        else:
            return self.reply(404, "<xml>" + element("status", 404) + "</xml>")
        self.reply(200, xml)

    def reply(self, code, xml):
        data = xml.encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", "application/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, fmt, *args):
        sys.stderr.write("aicloud: " + fmt % args + "\n")


if __name__ == "__main__":
    ap = argparse.ArgumentParser(description="AI cloud stand-in")
    ap.add_argument("--port", type=int, default=8080)
    ap.add_argument("--data", default=os.path.join(tempfile.gettempdir(), "aicloud"))
    args = ap.parse_args()
    DATA = os.path.abspath(args.data)
    os.makedirs(DATA, exist_ok=True)
    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    print("listening on http://127.0.0.1:%d/" % server.server_address[1], flush=True)
    server.serve_forever()
