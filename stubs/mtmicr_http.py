"""Stand-in for a cheque and ID-card scanner on the network. It is not the real device: it answers
the three requests that the library sends to a scanner's Uri by calling the driver stand-in,
libMTMICR.so, through ctypes on one opened device, so both forms reach the same device logic.

    python3 mtmicr_http.py PORT [DEVICE]

GET /excella?DeviceInformation=NAME, POST /excella?DeviceScan with the DeviceSettings XML, and GET
of an image's relative URL. A driver status other than MICR_ST_OK answers HTTP 500 with the status
in the body, and so does MICR_ST_ERR_LOAD_XML for scan settings that are not well-formed XML. It
serves on 127.0.0.1 only, and builds libMTMICR.so beside itself when it is missing.
"""
import ctypes
import os
import subprocess
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import unquote
from xml.etree import ElementTree

HERE = os.path.dirname(os.path.abspath(__file__))
LIBRARY = os.path.join(HERE, "libMTMICR.so")
BAD_BUFFER_SIZE = 60
ERR_LOAD_XML = 28


def load_driver():
    if not os.path.exists(LIBRARY):
        subprocess.run(["gcc", "-shared", "-fPIC", "-O2", "-o", LIBRARY, os.path.join(HERE, "mtmicr.c")], check=True)
    return ctypes.CDLL(LIBRARY)


DRIVER = load_driver()


def call_for_text(function, *args):
    buffer = ctypes.create_string_buffer(65536)
    size = ctypes.c_uint(len(buffer))
    status = function(*args, buffer, ctypes.byref(size))
    return status, buffer.value


def get_image(device, url):
    size = ctypes.c_uint(0)
    status = DRIVER.MTMICRGetImage(device, url, None, ctypes.byref(size))
    if status != BAD_BUFFER_SIZE:
        return status, b""
    buffer = ctypes.create_string_buffer(size.value)
    status = DRIVER.MTMICRGetImage(device, url, buffer, ctypes.byref(size))
    return status, buffer.raw[:size.value]


class ScannerHandler(BaseHTTPRequestHandler):
    device = b""

    def answer(self, status, body, content_type):
        if status != 0:
            body, content_type = str(status).encode(), "text/plain"
        self.send_response(200 if status == 0 else 500)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(body)))
        self.send_header("Connection", "close")
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        path, _, query = self.path.partition("?")
        if path == "/excella" and query.startswith("DeviceInformation="):
            name = unquote(query[len("DeviceInformation="):]).encode()
            self.answer(*call_for_text(DRIVER.MTMICRQueryInfo, self.device, name), "text/xml")
        else:
            self.answer(*get_image(self.device, unquote(path).encode()), "application/octet-stream")

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        if self.path == "/excella?DeviceScan":
            try:
                ElementTree.fromstring(body)
            except ElementTree.ParseError:
                return self.answer(ERR_LOAD_XML, b"", "")
            self.answer(*call_for_text(DRIVER.MTMICRProcessCheck, self.device, body), "text/xml")
        else:
            self.answer(21, b"", "")  # MICR_ST_FUNCTION_NOT_SUPPORTED

    def log_message(self, format, *args):
        pass


def main():
    port = int(sys.argv[1])
    if len(sys.argv) > 2:
        device = sys.argv[2].encode()
    else:
        status, device = call_for_text(DRIVER.MTMICRGetDevice, 1)
        if status != 0:
            sys.exit("no device: status %d" % status)
    status = DRIVER.MTMICROpenDevice(device)
    if status != 0:
        sys.exit("cannot open %s: status %d" % (device.decode(), status))
    ScannerHandler.device = device
    server = HTTPServer(("127.0.0.1", port), ScannerHandler)
    print("scanner %s on http://127.0.0.1:%d/" % (device.decode().strip(), port), flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
