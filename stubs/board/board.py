#!/usr/bin/python3
"""Stand-in for a controller board, a device that is not to be had here.

An SSH server (Debian's python3-paramiko) on port 22, IPv4 and IPv6, run by stubs/lan inside the board's
network namespace: password login as uscope, an exec channel per command, a PTY shell (BusyBox-like
prompts, su to root) and SFTP (relative paths resolve to /home/uscope). It answers the commands that the
board utility sends from the board's state, a JSON file that the run prepares and can read back, and from
the namespace's own network settings. Its files live in the folder <state>.fs beside the state file.

usage: board.py STATE.json
"""
import contextlib
import gzip
import json
import os
import posixpath
import re
import socket
import subprocess
import sys
import threading
import time

import paramiko

STATE = os.path.abspath(sys.argv[1])
ROOT = STATE + ".fs"
HOME = "/home/uscope"
lock = threading.RLock()
transports = []
up = threading.Event()
listening = threading.Event()


@contextlib.contextmanager
def state():
    """The board's state, saved back when the block ends."""
    with lock:
        with open(STATE) as f:
            s = json.load(f)
        yield s
        with open(STATE + ".tmp", "w") as f:
            json.dump(s, f, indent=2)
        os.replace(STATE + ".tmp", STATE)
        os.chmod(STATE, 0o666)


def local(path):
    """A board path, absolute or relative to the home folder, in the board's file folder."""
    return os.path.join(ROOT, posixpath.normpath(posixpath.join(HOME, path)).lstrip("/"))


def ip(*args):
    return subprocess.run(["ip", *args], capture_output=True, text=True).stdout


def version_blocks(s):
    return "".join("--- ./%s ---\nName: %s\nVersion: %s\nRevision: %s\n\n" % (m, m.split("/")[1], v["version"], v["revision"])
                   for m, v in s["software"].items())


def reboot(delay=0.3):
    """Ends every session, stops answering on port 22 for a while, then boots as the state says."""
    def run():
        time.sleep(delay)
        up.clear()
        while listening.is_set():
            time.sleep(0.05)
        for t in list(transports):
            t.close()
        time.sleep(state_value("reboot_seconds"))
        while state_value("stays_down"):
            time.sleep(0.5)
        with state() as s:
            if s["boot_targets"].startswith("mmc1"):
                s["partition"] = "sdsetup"
            elif s.get("stage") == "staged":
                s["partition"], s["stage"] = "recovery", "to_main"
            else:
                s["partition"] = "main"
            if s.get("next_ipv4"):
                ip("addr", "flush", "dev", "eth0", "scope", "global")
                ip("addr", "add", s["next_ipv4"] + "/24", "brd", "+", "dev", "eth0")
                s["ipv4"], s["next_ipv4"] = s["next_ipv4"], None
            s["services_until"] = time.time() + s["services_seconds"]
        up.set()
    threading.Thread(target=run, daemon=True).start()


def state_value(key):
    with state() as s:
        return s[key]


def run(cmd, root):
    """Output and exit code of one command line, as the board's shell gives them."""
    with state() as s:
        now = time.time()
        if cmd.startswith("ifconfig | grep inet | grep Bcast"):
            return "".join(l.split()[3].split("/")[0] + "\n" for l in ip("-o", "-4", "addr", "show", "dev", "eth0").splitlines()) + (s["extra_ipv4"] + "\n" if s["extra_ipv4"] else ""), 0
        if cmd.startswith("ifconfig | grep inet6 | grep fe80::"):
            return "".join(l.split()[3].split("/")[0] + "\n" for l in ip("-o", "-6", "addr", "show", "dev", "eth0", "scope", "link").splitlines()), 0
        if cmd.startswith("ifconfig | grep HWaddr"):
            with open("/sys/class/net/eth0/address") as f:
                return f.read().upper(), 0
        if cmd == "hostname":
            return (s["hostname"] or "(none)") + "\n", 0
        if cmd.startswith("cat /etc/os-release | grep svn"):
            return s["build"] + "\n", 0
        if cmd.startswith("[ -e /usr/sbin/fw_setenv ]"):
            return ("1" if s["fw_setenv"] else "0") + "\n", 0
        if cmd.startswith("[ -e /mnt/calibrations ]"):
            return ("1" if s["calibrations"] else "0") + "\n", 0
        if cmd == "mountpoint -n /":
            return "/dev/mmcblk0p%d /\n" % (2 if s["partition"] == "recovery" else 1), 0
        if cmd.startswith("[ -e /usr/bin/get_qdafsem_versions ]"):
            return version_blocks(s) + "\n", 0
        if cmd.startswith("[ -e /home/uscope/utils/get_fw_versions.sh ]"):
            return ("\n".join(s["fw"]) if s["fw"] is not None else "") + "\n", 0
        if cmd.startswith("[ -e /home/uscope/utils/get_hw_versions.sh ]"):
            return ("\n".join(s["hw"]) if s["hw"] is not None else "") + "\n", 0
        if cmd == "df":
            return ("Filesystem 1K-blocks Used Available Use% Mounted on\n/dev/root 1998672 812344 1067088 43% /\n"
                    + ("/dev/mmcblk0p3 12835264 41028 12122412 0% /mnt/data\n" if s["data_partition"] else "")), 0
        if cmd == "/bin/pidof S95uscope":
            return ("1207\n", 0) if now < s["services_until"] else ("", 1)
        if cmd == "date +'%s'":
            return "%d\n" % (now + s["clock_offset"]), 0
        m = re.fullmatch(r"date @(\d+)", cmd)
        if m and root:
            s["clock_offset"] = int(m.group(1)) - now
            return time.strftime("%a %b %e %H:%M:%S UTC %Y\n", time.gmtime(int(m.group(1)))), 0
        if cmd == "fw_printenv board | sed -e 's/board=//'" and root:
            return s["board"] + "\n", 0
        if cmd == "[ -e /root/update_qd_binaries ] && echo '1' || echo '2'" and root:
            return ("1" if s["update_qd_binaries"] else "2") + "\n", 0
        if cmd == "mv /home/uscope/rootfs.ext2.gz /" and root:
            if not os.path.exists(local("rootfs.ext2.gz")):
                return "mv: can't rename '/home/uscope/rootfs.ext2.gz': No such file or directory\n", 1
            os.replace(local("rootfs.ext2.gz"), local("/rootfs.ext2.gz"))
            return "", 0
        if cmd == "/root/upgrade_system" and root:
            try:
                with gzip.open(local("/rootfs.ext2.gz")) as f:
                    revision = re.search(rb"svn(\d+)", f.read()).group(1).decode()
            except (OSError, AttributeError):
                return "upgrade_system: /rootfs.ext2.gz is not a system image\n", 1
            s["stage"], s["image_build"] = "staged", revision
            reboot()
            return "Image r%s staged\nRebooting into recovery partition\n" % revision, 0
        m = re.fullmatch(r"fw_setenv boot_targets (.*)", cmd)
        if m and root:
            s["boot_targets"] = m.group(1)
            return "", 0
        if cmd == "/root/setup_sdcard" and root and s["partition"] == "sdsetup":
            s["data_partition"] = True
            return "Creating storage partition /dev/mmcblk0p3\nFormatting /mnt/data\nDone\n", 0
        m = re.fullmatch(r"/root/update_qd_binaries(?: '(\d*)')?(?: '(\d*)')?", cmd)
        if m and root and s["update_qd_binaries"]:
            sw, fw = m.group(1) or s["svn_head"], m.group(2)
            for v in s["software"].values():
                v["revision"] = sw
            if fw and s["fw"] is not None:
                s["fw"] = [re.sub(r"= *\d+", "= " + fw, l) for l in s["fw"]]
            s["services_until"] = now + s["services_seconds"]
            return "Checking out software r%s%s\nRestarting state machines\n" % (sw, " and firmware r" + fw if fw else ""), 0
        if cmd == "reboot" and root:
            reboot()
            return "The system is going down NOW!\n", 0
        return "sh: %s: not found\n" % cmd.split(" ")[0], 127


class Files(paramiko.SFTPServerInterface):
    """The board's files over SFTP."""

    def canonicalize(self, path):
        return posixpath.normpath(posixpath.join(HOME, path))

    def stat(self, path):
        try:
            return paramiko.SFTPAttributes.from_stat(os.stat(local(path)))
        except OSError as e:
            return paramiko.SFTPServer.convert_errno(e.errno)

    lstat = stat

    def open(self, path, flags, attr):
        try:
            os.makedirs(os.path.dirname(local(path)), exist_ok=True)
            fd = os.open(local(path), flags, 0o644)
        except OSError as e:
            return paramiko.SFTPServer.convert_errno(e.errno)
        handle = paramiko.SFTPHandle(flags)
        handle.readfile = handle.writefile = os.fdopen(fd, "r+b" if flags & os.O_RDWR else "wb" if flags & os.O_WRONLY else "rb")
        return handle


def shell(chan):
    """A PTY shell: echoes what is typed, answers a line at a time and prompts."""
    with state() as s:
        recovery = s["partition"] == "recovery" and s.get("stage") == "to_main"
        if recovery:
            s["stage"], s["build"] = None, s["image_build"]
    if recovery:
        # The recovery system writes the staged image into the main partition, then boots it.
        for percent in (0, 25, 50, 75, 100):
            chan.send("Writing system image to /dev/mmcblk0p1: %d%%\r\n" % percent)
            time.sleep(0.1)
        chan.send("Rebooting into main partition\r\n~ # ")
        reboot()
        return
    root, password_wanted, line = False, False, b""
    while True:
        data = chan.recv(1024)
        if not data:
            return
        for byte in data:
            if byte not in b"\r\n":
                line += bytes([byte])
                continue
            if not line and not password_wanted:
                continue
            cmd, line = line.decode(errors="replace"), b""
            if password_wanted:
                password_wanted = False
                root = cmd == state_value("root_password")
                chan.send("\r\n" if root else "\r\nsu: incorrect password\r\n")
            elif cmd == "su":
                chan.send("su\r\nPassword: ")
                password_wanted = True
                continue
            elif cmd == "exit":
                chan.close()
                return
            else:
                out, _ = run(cmd, root)
                chan.send((cmd + "\n" + out).replace("\n", "\r\n"))
            chan.send("~ # " if root else "~ $ ")


class Server(paramiko.ServerInterface):
    def get_allowed_auths(self, username):
        return "password"

    def check_auth_password(self, username, password):
        ok = username == "uscope" and password == state_value("password")
        return paramiko.AUTH_SUCCESSFUL if ok else paramiko.AUTH_FAILED

    def check_channel_request(self, kind, chanid):
        return paramiko.OPEN_SUCCEEDED if kind == "session" else paramiko.OPEN_FAILED_ADMINISTRATIVELY_PROHIBITED

    def check_channel_pty_request(self, *args):
        return state_value("pty")

    def check_channel_shell_request(self, channel):
        threading.Thread(target=shell, args=(channel,), daemon=True).start()
        return True

    def check_channel_exec_request(self, channel, command):
        def answer():
            out, code = run(command.decode(errors="replace"), False)
            channel.sendall(out.encode())
            channel.send_exit_status(code)
            channel.close()
        threading.Thread(target=answer, daemon=True).start()
        return True


def serve(sock, key):
    transport = paramiko.Transport(sock)
    transport.add_server_key(key)
    transport.set_subsystem_handler("sftp", paramiko.SFTPServer, Files)
    transports.append(transport)
    if not up.is_set():
        transport.close()
    try:
        transport.start_server(server=Server())
        while transport.is_active():
            time.sleep(0.2)
    except Exception:
        pass
    finally:
        transports.remove(transport)


def main():
    os.makedirs(local(HOME), exist_ok=True)
    keyfile = STATE + ".key"
    if not os.path.exists(keyfile):
        paramiko.RSAKey.generate(2048).write_private_key_file(keyfile)
    key = paramiko.RSAKey(filename=keyfile)
    with state() as s:
        s["services_until"] = 0
    up.set()
    while True:
        up.wait()
        listener = socket.socket(socket.AF_INET6, socket.SOCK_STREAM)
        listener.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        listener.setsockopt(socket.IPPROTO_IPV6, socket.IPV6_V6ONLY, 0)
        listener.bind(("::", 22))
        listener.listen(16)
        listener.settimeout(0.1)
        listening.set()
        while up.is_set():
            try:
                sock, _ = listener.accept()
            except socket.timeout:
                continue
            threading.Thread(target=serve, args=(sock, key), daemon=True).start()
        listener.close()
        listening.clear()


if __name__ == "__main__":
    main()
