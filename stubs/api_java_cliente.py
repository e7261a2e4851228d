#!/usr/bin/env python3
"""Stand-in for the Java API: a small client of the bridge's TCP wrapper (TCPBridgeWrapper).

It sends one terminal request (a DTOProxyMensaje in XML) and one print request (the terminals'
PRNRQC message), each framed between STX and ETX, and prints each answer.
Usage: api_java_cliente.py [PORT] [EMPCOD] [TERMCOD] [MESSAGE] [PRINTER]
"""
import socket, sys
from xml.sax.saxutils import escape

port = int(sys.argv[1]) if len(sys.argv) > 1 else 2988
emp, term, msg = (sys.argv[2:5] + ["", "", "BVERQC"][len(sys.argv[2:5]):])[:3]
printer = sys.argv[5] if len(sys.argv) > 5 else ""


def ask(text):
    with socket.create_connection(("127.0.0.1", port), timeout=60) as s:
        s.sendall(b"\x02" + text.encode("latin-1") + b"\x03")
        data = b""
        while b"\x03" not in data:
            chunk = s.recv(4096)
            if not chunk:
                break
            data += chunk
    return data.decode("latin-1").strip("\x02\x03")


dto = ('<?xml version="1.0" encoding="utf-16"?><DTOProxyMensaje xmlns="DTOProxyMensaje">'
       f"<EmpCod>{escape(emp)}</EmpCod><TermCod>{escape(term)}</TermCod>"
       f"<Mensaje>{escape(msg)}</Mensaje><Timeout>30</Timeout><EsException>false</EsException>"
       "</DTOProxyMensaje>")
print("terminal request answer:", ask(dto))


def field(name, value):
    return f"<CAMPO>{name}<VALOR>{value}<FS>"


body = ("PRNRQC" + field("NROSERIE", "0") + field("APPVER", "1") + field("TIPOIMPRESORA", "1")
        + field("NOMIMPRESORA", printer) + field("COPIAS", "1")
        + field("DISVOUCHER", "API JAVA\nPRUEBA DE IMPRESION\n<CORTE>"))
print("print request answer:", ask(f"<INICMD>{body}<FINCMD><LRC>{len(body):05d}"))
