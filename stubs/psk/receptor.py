#!/usr/bin/env python3
"""Stand-in for PSKReporter's report receiver (report.pskreporter.info, UDP 4739), which can't be reached here.

Listens on 127.0.0.1:<port> for IPFIX reports, reads their templates and data records and prints the receiver
(call, locator, software) and each spot (call, frequency, SNR, mode, locator, time).
  python3 receptor.py 4739
"""
import socket
import struct
import sys
import time

NOMBRES = {1: "call", 2: "receptor", 3: "grid", 4: "grid_receptor", 5: "frecuencia", 6: "snr", 8: "software",
           10: "modo", 11: "fuente", 150: "hora"}


def leer(datos, plantillas):
    version, largo = struct.unpack(">HH", datos[:4])
    if version != 10 or largo != len(datos):
        raise ValueError("no es un mensaje IPFIX")
    registros, p = [], 16
    while p + 4 <= len(datos):
        conjunto, fin = struct.unpack(">HH", datos[p:p + 4])
        q, fin = p + 4, p + fin
        if conjunto in (2, 3):
            plantilla, n = struct.unpack(">HH", datos[q:q + 4])
            q += 6 if conjunto == 3 else 4
            campos = []
            for _ in range(n):
                ie, tam = struct.unpack(">HH", datos[q:q + 4])
                q += 8 if ie & 0x8000 else 4
                campos.append((ie & 0x7FFF, tam))
            plantillas[plantilla] = campos
        elif conjunto in plantillas:
            while fin - q >= 4:
                registro = {}
                for ie, tam in plantillas[conjunto]:
                    if tam == 0xFFFF:
                        tam = datos[q]
                        q += 1
                        valor = datos[q:q + tam].decode("utf-8", "replace")
                    else:
                        valor = int.from_bytes(datos[q:q + tam], "big", signed=(ie == 6))
                    registro[NOMBRES.get(ie, ie)] = valor
                    q += tam
                registros.append(registro)
        p = fin
    return registros


def main():
    puerto = int(sys.argv[1]) if len(sys.argv) > 1 else 4739
    s = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
    s.bind(("127.0.0.1", puerto))
    print(f"escuchando en 127.0.0.1:{puerto}", flush=True)
    plantillas = {}
    while True:
        datos, origen = s.recvfrom(65535)
        try:
            for r in leer(datos, plantillas):
                if "receptor" in r:
                    print(f"receptor {r['receptor']} {r.get('grid_receptor', '')} ({r.get('software', '')})")
                else:
                    hora = time.strftime("%Y-%m-%d %H:%M:%S", time.gmtime(r.get("hora", 0)))
                    print(f"  {r.get('call')} {r.get('frecuencia')} Hz {r.get('snr')} dB {r.get('modo')} "
                          f"{r.get('grid', '')} {hora}")
        except (ValueError, struct.error, IndexError) as e:
            print(f"mensaje de {origen[0]} no valido: {e}")
        sys.stdout.flush()


if __name__ == "__main__":
    main()
