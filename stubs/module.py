#!/usr/bin/env python3
"""Stand-in for the Wi-Fi/serial module (not part of either program), Python 3 standard library only.

For each device it stands in for, it sends once a second a beacon datagram as SOLNOTRO.udpReceive
reads it (MAC in bytes 0-5, Wi-Fi mode in byte 6, "Ver<version>," after it, SSID in bytes
106-137) from <device address>:5073 to the program's address, and listens on
<device address>:5074. It also opens a pseudo-terminal as the module's COM port and records its
path under HKLM\\HARDWARE\\DEVICEMAP\\SERIALCOMM in Mono's registry until it stops.

On TCP and on the COM port it speaks the module's command language: "$$$" enters command mode
(CMD), "set sys led 0x<n>" sets the LED state (AOK), "exit" leaves command mode (EXIT), any other
command answers ERR. In data mode it sends back what it receives, as a loop-back on the module's
serial side. It prints each command, LED state and data line that it receives.

Run: python3 stubs/module.py [--program 127.0.0.1:5073] [--device ADDRESS,SSID,MAC,MODE,VERSION ...]
"""
import argparse
import os
import signal
import socket
import threading
import time
import tty
import xml.etree.ElementTree as ET

BEACON_PORT = 5073
COMMAND_PORT = 5074
REGISTRY_KEY = "/etc/mono/registry/LocalMachine/hardware/devicemap/serialcomm"
REGISTRY_VALUE = "\\Device\\ModuleStandIn"
DEFAULT_DEVICES = ["127.0.0.2,MODULE-1,00:06:66:00:00:02,0,1.0.2",
                   "127.0.0.3,MODULE-2,00:06:66:00:00:03,1,1.1.0"]
print_lock = threading.Lock()


def log(where, text):
    with print_lock:
        print(f"[{where}] {text}", flush=True)


def beacon(ssid, mac, mode, version):
    """One beacon: MAC, mode byte, "Ver<version>," and the SSID (NUL-padded) at byte 106."""
    data = bytearray(138)
    data[0:6] = bytes(int(b, 16) for b in mac.split(":"))
    data[6] = mode
    ver = f"Ver{version},".encode("ascii")
    data[7:7 + len(ver)] = ver
    data[106:106 + min(len(ssid), 32)] = ssid.encode("ascii")[:32]
    return bytes(data)


class Session:
    """The module's command language over one connection; send writes an answer back."""

    def __init__(self, where, send):
        self.where = where
        self.send = send
        self.command_mode = False
        self.pending = b""

    def receive(self, data):
        if not self.command_mode:
            if not data.startswith(b"$$$"):
                log(self.where, f"data: {data.decode('ascii', 'replace')!r}")
                self.send(data)
                return
            log(self.where, "command: $$$")
            self.command_mode = True
            self.send(b"CMD\r\n")
            data = data[3:].lstrip(b"\r\n")
        self.pending += data
        while self.command_mode and b"\n" in self.pending:
            line, self.pending = self.pending.split(b"\n", 1)
            self.command(line.rstrip(b"\r").decode("ascii", "replace").strip())
        if not self.command_mode and self.pending:
            rest, self.pending = self.pending, b""
            self.receive(rest)

    def command(self, line):
        if not line:
            return
        log(self.where, f"command: {line}")
        words = line.split()
        if words[:3] == ["set", "sys", "led"] and len(words) == 4 and words[3].lower().startswith("0x"):
            try:
                state = int(words[3], 16)
            except ValueError:
                self.send(b"ERR: bad LED state\r\n")
                return
            log(self.where, f"LED 0x{state:x}")
            self.send(b"AOK\r\n")
        elif line == "exit":
            self.command_mode = False
            self.send(b"EXIT\r\n")
        else:
            self.send(b"ERR: ?-Cmd\r\n")


def send_beacons(devices, program):
    sockets = []
    for address, ssid, mac, mode, version in devices:
        sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
        sock.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        sock.bind((address, BEACON_PORT))
        sockets.append((sock, beacon(ssid, mac, int(mode), version)))
    while True:
        for sock, data in sockets:
            sock.sendto(data, program)
        time.sleep(1)


def serve_tcp(address):
    server = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    server.bind((address, COMMAND_PORT))
    server.listen()
    while True:
        conn, peer = server.accept()
        threading.Thread(target=serve_connection, args=(conn, f"{address}:{COMMAND_PORT} from {peer[0]}"), daemon=True).start()


def serve_connection(conn, where):
    log(where, "connected")
    session = Session(where, conn.sendall)
    with conn:
        try:
            while data := conn.recv(1024):
                session.receive(data)
        except OSError:
            pass
    log(where, "closed")


def serve_pty():
    """Opens the COM port's pty; the stand-in keeps the slave open so that the port outlives a client."""
    master, slave = os.openpty()
    tty.setraw(slave)
    path = os.ttyname(slave)
    session = Session(f"COM {path}", lambda data: os.write(master, data))
    return master, path, session


def set_registry(path):
    """Adds (path) or removes (None) the stand-in's value in Mono's registry, keeping the other values."""
    os.makedirs(REGISTRY_KEY, exist_ok=True)
    file = os.path.join(REGISTRY_KEY, "values.xml")
    root = ET.parse(file).getroot() if os.path.exists(file) else ET.Element("values")
    for value in root.findall("value"):
        if value.get("name") == REGISTRY_VALUE:
            root.remove(value)
    if path is not None:
        ET.SubElement(root, "value", name=REGISTRY_VALUE, type="string").text = path
    ET.ElementTree(root).write(file, encoding="unicode")


def main():
    parser = argparse.ArgumentParser(description="Stand-in for the Wi-Fi/serial module.")
    parser.add_argument("--program", default="127.0.0.1:5073", help="where beacons go (the program's address)")
    parser.add_argument("--device", action="append", help="ADDRESS,SSID,MAC,MODE,VERSION (default: two devices)")
    args = parser.parse_args()
    host, port = args.program.rsplit(":", 1)
    devices = [d.split(",") for d in (args.device or DEFAULT_DEVICES)]

    for address, ssid, *_ in devices:
        threading.Thread(target=serve_tcp, args=(address,), daemon=True).start()
        log(f"{address}:{COMMAND_PORT}", f"device {ssid} listening")
    threading.Thread(target=send_beacons, args=(devices, (host, int(port))), daemon=True).start()
    signal.signal(signal.SIGTERM, signal.default_int_handler)
    master, path, session = serve_pty()
    set_registry(path)
    log("COM", f"port {path} recorded in Mono's registry")
    try:
        while True:
            session.receive(os.read(master, 1024))
    except KeyboardInterrupt:
        pass
    finally:
        set_registry(None)
        log("COM", f"port {path} removed from Mono's registry")


if __name__ == "__main__":
    main()
