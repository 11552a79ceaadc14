#!/usr/bin/env python3
"""Stand-in for QRZ.com's Logbook API and eQSL's ADIF import (no real account or network here).

One small HTTP server on 127.0.0.1:<port>:
  POST /api                      QRZ Logbook API: form KEY, ACTION=INSERT (ADIF=one record) or STATUS;
                                 answers RESULT=OK&LOGID=..&COUNT=1, RESULT=FAIL&REASON=...,
                                 a duplicate is "RESULT=FAIL&REASON=Unable to add QSO to database: duplicate".
  POST /qslcard/ImportADIF.cfm   eQSL import: multipart (EQSL_USER, EQSL_PSWD, file "Filename") or
                                 urlencoded (ADIFData); answers HTML "Result: N out of M records added"
                                 with "Warning: ... Bad record: Duplicate" lines, or "Error: No match on
                                 eQSL_User/eQSL_Pswd".
The records received are kept in <datos>/qrz.json and <datos>/eqsl.json (they survive a restart).
A duplicate is the same call + band + mode + date + time (HHMM). A wrong key / user / password is refused.

  python3 servidor_log.py 8787 [--qrz-key KEY] [--eqsl-usuario USER] [--eqsl-clave PASS] [--datos DIR]
(or the environment variables QRZ_KEY, EQSL_USUARIO, EQSL_CLAVE, SERVIDOR_LOG_DATOS).
Point the program at it with the settings QrzUrl = http://127.0.0.1:8787/api and
EqslUrl = http://127.0.0.1:8787/qslcard/ImportADIF.cfm.
"""
import argparse
import email.parser
import email.policy
import html
import json
import os
import re
import sys
import tempfile
import threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, quote

CAMPOS = ("CALL", "QSO_DATE", "TIME_ON", "BAND", "MODE")


def registros_adif(texto):
    """Splits ADIF text into records (dicts of upper-case field names); the header is dropped."""
    m = re.search(r"<\s*eoh\s*>", texto, re.I)
    if m:
        texto = texto[m.end():]
    lista, actual, pos = [], {}, 0
    etiqueta = re.compile(r"<\s*([A-Za-z0-9_]+)\s*(?::\s*(\d+)(?::[A-Za-z])?)?\s*>")
    while True:
        m = etiqueta.search(texto, pos)
        if not m:
            break
        nombre = m.group(1).upper()
        if nombre == "EOR":
            lista.append(actual)
            actual = {}
            pos = m.end()
        elif m.group(2) is not None:
            n = int(m.group(2))
            actual[nombre] = texto[m.end():m.end() + n]
            pos = m.end() + n
        else:
            pos = m.end()
    return lista


def campos_cabecera(texto):
    """Fields written before <EOH> (eQSL also reads EQSL_USER / EQSL_PSWD from there)."""
    m = re.search(r"<\s*eoh\s*>", texto, re.I)
    if not m:
        return {}
    return {k.upper(): v for k, v in
            ((e.group(1), texto[e.end():e.end() + int(e.group(2))])
             for e in re.finditer(r"<\s*([A-Za-z0-9_]+)\s*:\s*(\d+)\s*>", texto[:m.start()]))}


def clave_qso(r):
    return "|".join([r.get("CALL", "").upper(), r.get("BAND", "").lower(), r.get("MODE", "").upper(),
                     r.get("QSO_DATE", ""), r.get("TIME_ON", "")[:4]])


class Libro:
    """Records kept for one service, with duplicate detection, saved as JSON."""

    def __init__(self, ruta):
        self.ruta = ruta
        self.cerrojo = threading.Lock()
        self.qsos = json.load(open(ruta, encoding="utf-8")) if os.path.exists(ruta) else []
        self.claves = {clave_qso(r) for r in self.qsos}

    def agregar(self, r):
        """Returns None when added, else the reason it was refused."""
        faltan = [c for c in CAMPOS if not r.get(c)]
        if faltan:
            return "missing " + ",".join(faltan)
        with self.cerrojo:
            k = clave_qso(r)
            if k in self.claves:
                return "duplicate"
            self.claves.add(k)
            self.qsos.append(r)
            with open(self.ruta + ".tmp", "w", encoding="utf-8") as f:
                json.dump(self.qsos, f, indent=1)
            os.replace(self.ruta + ".tmp", self.ruta)
            return None


class Manejador(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"   # keep-alive, as the real servers answer
    cfg = None
    qrz = None
    eqsl = None

    def responder(self, codigo, texto, tipo="text/plain"):
        cuerpo = texto.encode("utf-8")
        self.send_response(codigo)
        self.send_header("Content-Type", tipo + "; charset=utf-8")
        self.send_header("Content-Length", str(len(cuerpo)))
        self.end_headers()
        self.wfile.write(cuerpo)

    def do_POST(self):
        datos = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        ruta = self.path.split("?")[0].rstrip("/").lower()
        if ruta == "/api":
            self.qrz_api(parse_qs(datos.decode("utf-8", "replace"), keep_blank_values=True))
        elif ruta.endswith("/importadif.cfm"):
            self.eqsl_importar(self.formulario(datos))
        else:
            self.responder(404, "not found")

    def formulario(self, datos):
        tipo = self.headers.get("Content-Type", "")
        if tipo.lower().startswith("multipart/form-data"):
            msj = email.parser.BytesParser(policy=email.policy.HTTP).parsebytes(
                b"Content-Type: " + tipo.encode() + b"\r\n\r\n" + datos)
            campos = {}
            for parte in msj.iter_parts():
                nombre = parte.get_param("name", header="content-disposition")
                campos[nombre] = parte.get_payload(decode=True).decode("utf-8", "replace")
            return campos
        return {k: v[0] for k, v in parse_qs(datos.decode("utf-8", "replace"), keep_blank_values=True).items()}

    # ---------------- QRZ Logbook API ----------------
    def qrz_api(self, form):
        uno = lambda k: (form.get(k) or [""])[0]
        if uno("KEY") != self.cfg.qrz_key:
            return self.responder(200, "RESULT=FAIL&REASON=invalid api key&EXTENDED=")
        accion = uno("ACTION").upper()
        if accion == "STATUS":
            datos = "CALLSIGN=%s&COUNT=%d" % (self.cfg.qrz_indicativo, len(self.qrz.qsos))
            return self.responder(200, "RESULT=OK&DATA=" + quote(datos, safe=""))
        if accion != "INSERT":
            return self.responder(200, "RESULT=FAIL&REASON=invalid action&EXTENDED=")
        regs = registros_adif(uno("ADIF"))
        if len(regs) != 1:
            return self.responder(200, "RESULT=FAIL&REASON=expected one ADIF record, got %d&EXTENDED=" % len(regs))
        motivo = self.qrz.agregar(regs[0])
        if motivo == "duplicate":
            return self.responder(200, "RESULT=FAIL&REASON=Unable to add QSO to database: duplicate&EXTENDED=")
        if motivo:
            return self.responder(200, "RESULT=FAIL&REASON=Unable to add QSO to database: %s&EXTENDED=" % motivo)
        self.responder(200, "RESULT=OK&LOGID=%d&COUNT=1" % len(self.qrz.qsos))

    # ---------------- eQSL ImportADIF ----------------
    def eqsl_importar(self, campos):
        adif = campos.get("Filename") or campos.get("ADIFData") or ""
        cab = campos_cabecera(adif)
        usuario = campos.get("EQSL_USER") or cab.get("EQSL_USER", "")
        clave = campos.get("EQSL_PSWD") or cab.get("EQSL_PSWD", "")
        lineas = []
        if usuario.upper() != self.cfg.eqsl_usuario.upper() or clave != self.cfg.eqsl_clave:
            lineas.append("Error: No match on eQSL_User/eQSL_Pswd")
        else:
            regs = registros_adif(adif)
            agregados = 0
            for r in regs:
                motivo = self.eqsl.agregar(r)
                if motivo is None:
                    agregados += 1
                    continue
                f = r.get("QSO_DATE", "")
                lineas.append("Warning: Y=%s M=%s D=%s %s %s %s Bad record: %s" % (
                    f[:4], f[4:6], f[6:8], r.get("CALL", ""), r.get("BAND", "").upper(), r.get("MODE", ""),
                    "Duplicate" if motivo == "duplicate" else html.escape(motivo)))
            lineas.insert(0, "Result: %d out of %d records added" % (agregados, len(regs)))
        self.responder(200, "<HTML><HEAD></HEAD><BODY>\n" + "<BR>\n".join(lineas) + "<BR>\n</BODY></HTML>\n",
                       "text/html")

    def log_message(self, formato, *args):
        sys.stderr.write("servidor_log: " + (formato % args) + "\n")


def main():
    p = argparse.ArgumentParser(description="Stand-in for QRZ's logbook API and eQSL's ADIF import")
    p.add_argument("puerto", type=int)
    p.add_argument("--qrz-key", default=os.environ.get("QRZ_KEY", "CLAVE-QRZ-PRUEBA"))
    p.add_argument("--qrz-indicativo", default=os.environ.get("QRZ_INDICATIVO", "N0CALL"))
    p.add_argument("--eqsl-usuario", default=os.environ.get("EQSL_USUARIO", "N0CALL"))
    p.add_argument("--eqsl-clave", default=os.environ.get("EQSL_CLAVE", "clave-eqsl"))
    p.add_argument("--datos", default=os.environ.get("SERVIDOR_LOG_DATOS",
                                                     os.path.join(tempfile.gettempdir(), "servidor_log")))
    cfg = p.parse_args()
    os.makedirs(cfg.datos, exist_ok=True)
    Manejador.cfg = cfg
    Manejador.qrz = Libro(os.path.join(cfg.datos, "qrz.json"))
    Manejador.eqsl = Libro(os.path.join(cfg.datos, "eqsl.json"))
    srv = ThreadingHTTPServer(("127.0.0.1", cfg.puerto), Manejador)
    print("servidor_log: http://127.0.0.1:%d/api (QRZ), http://127.0.0.1:%d/qslcard/ImportADIF.cfm (eQSL), datos en %s"
          % (cfg.puerto, cfg.puerto, cfg.datos), flush=True)
    try:
        srv.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    main()
