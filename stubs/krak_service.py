#!/usr/bin/env python3
"""Stand-in for the Krak listing service, for running and testing the Krak Uploader without it.

It keeps its houses, keyed on the case number, in a JSON file, and takes them two ways:
- a form post (application/x-www-form-urlencoded, ISO-8859-1) to any path: stores or replaces
  the house under Sagsnummer with the fields sent, or removes it on Slet=TRUE; answers "OK".
- SOAP 1.1 at /LRHuse.asmx, the operation named by the SOAPAction header: CreateOrUpdateHouse
  stores or replaces the house, DeleteHouse removes it, GetSagsNrs lists the stored numbers.
  A wrong username or password gets a SOAP fault.

Usage: python3 stubs/krak_service.py PORT USERNAME PASSWORD HOUSES.json   (listens on 127.0.0.1)
"""
import json
import os
import sys
import threading
import urllib.parse
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

SOAP_PATH = "/LRHuse.asmx"
SOAP = "http://schemas.xmlsoap.org/soap/envelope/"
SERVICE = "http://tempuri.org/"
NIL = "{http://www.w3.org/2001/XMLSchema-instance}nil"
ET.register_namespace("soap", SOAP)


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        if self.path.split("?")[0] == SOAP_PATH:
            self.soap(body)
        else:
            fields = dict(urllib.parse.parse_qsl(body.decode("latin-1"), keep_blank_values=True, encoding="latin-1"))
            with self.server.lock:
                houses = self.server.load()
                if fields.get("Slet") == "TRUE":
                    houses.pop(fields.get("Sagsnummer"), None)
                else:
                    houses[fields.get("Sagsnummer")] = fields
                self.server.save(houses)
            self.answer(200, "text/plain", "OK")

    def soap(self, body):
        operation = self.headers.get("SOAPAction", "").strip('"')[len(SERVICE):]
        try:
            call = ET.fromstring(body).find("{%s}Body" % SOAP)[0]
        except (ET.ParseError, TypeError, IndexError):
            return self.fault("soap:Client", "The request is not a SOAP message")
        values = {child.tag.split("}")[-1]: None if child.get(NIL) == "true" else child.text or "" for child in call}
        if (values.get("username"), values.get("password")) != (self.server.username, self.server.password):
            return self.fault("soap:Client", "Wrong username or password")
        response = ET.Element("{%s}%sResponse" % (SERVICE, operation))
        result = ET.SubElement(response, "{%s}%sResult" % (SERVICE, operation))
        with self.server.lock:
            houses = self.server.load()
            if operation == "CreateOrUpdateHouse":
                houses[values["sagsNr"]] = values
            elif operation == "DeleteHouse":
                houses.pop(values["sagsNr"], None)
            elif operation == "GetSagsNrs":
                for number in sorted(houses):
                    ET.SubElement(result, "{%s}string" % SERVICE).text = number
            else:
                return self.fault("soap:Client", "Unknown operation " + operation)
            self.server.save(houses)
        if operation != "GetSagsNrs":
            result.text = "OK"
        self.envelope(200, response)

    def fault(self, code, text):
        fault = ET.Element("{%s}Fault" % SOAP)
        ET.SubElement(fault, "faultcode").text = code
        ET.SubElement(fault, "faultstring").text = text
        self.envelope(500, fault)

    def envelope(self, status, content):
        envelope = ET.Element("{%s}Envelope" % SOAP)
        ET.SubElement(envelope, "{%s}Body" % SOAP).append(content)
        self.answer(status, "text/xml; charset=utf-8", ET.tostring(envelope, encoding="unicode"))

    def answer(self, status, content_type, text):
        data = text.encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)


class Server(ThreadingHTTPServer):
    daemon_threads = True

    def load(self):
        if not os.path.exists(self.houses):
            return {}
        with open(self.houses, encoding="utf-8") as file:
            return json.load(file)

    def save(self, houses):
        with open(self.houses + ".tmp", "w", encoding="utf-8") as file:
            json.dump(houses, file, ensure_ascii=False, indent=1)
        os.replace(self.houses + ".tmp", self.houses)


def main():
    port, username, password, houses = sys.argv[1:5]
    server = Server(("127.0.0.1", int(port)), Handler)
    server.username, server.password, server.houses, server.lock = username, password, houses, threading.Lock()
    print("krak_service listening on 127.0.0.1:%s" % port, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
