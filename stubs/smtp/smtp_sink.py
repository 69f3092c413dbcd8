#!/usr/bin/env python3
"""SMTP sink: a stand-in for the mail server the suite's Mailer sends to (not part of the product).

Listens on loopback, accepts every message (no relay, no authentication) and keeps each one as
"<time>-<n>.eml" (the message as sent, after two X-Envelope-* header lines) in the mail folder.
Usage: smtp_sink.py [port] [folder]   (defaults 2525 and ./mail)
"""
import itertools, os, socketserver, sys, time

PORT = int(sys.argv[1]) if len(sys.argv) > 1 else 2525
FOLDER = sys.argv[2] if len(sys.argv) > 2 else os.path.join(os.path.dirname(os.path.abspath(__file__)), "mail")
COUNTER = itertools.count(1)


class Session(socketserver.StreamRequestHandler):
    def reply(self, line):
        self.wfile.write((line + "\r\n").encode("ascii"))

    def handle(self):
        sender, recipients = None, []
        self.reply("220 localhost SMTP sink ready")
        for raw in self.rfile:
            line = raw.decode("utf-8", "replace").rstrip("\r\n")
            verb = line[:4].upper()
            if verb in ("EHLO", "HELO"):
                self.reply("250-localhost" if verb == "EHLO" else "250 localhost")
                if verb == "EHLO":
                    self.reply("250-8BITMIME")
                    self.reply("250 SIZE 52428800")
            elif line.upper().startswith("MAIL FROM:"):
                sender, recipients = line[10:].strip().split(" ")[0], []
                self.reply("250 OK")
            elif line.upper().startswith("RCPT TO:"):
                if sender is None:
                    self.reply("503 Need MAIL command")
                else:
                    recipients.append(line[8:].strip().split(" ")[0])
                    self.reply("250 OK")
            elif verb == "DATA":
                if not recipients:
                    self.reply("503 Need RCPT command")
                    continue
                self.reply("354 End data with <CR><LF>.<CR><LF>")
                body = []
                for data in self.rfile:
                    if data.rstrip(b"\r\n") == b".":
                        break
                    body.append(data[1:] if data.startswith(b"..") else data)
                self.store(sender, recipients, b"".join(body))
                sender, recipients = None, []
                self.reply("250 OK queued")
            elif verb == "RSET":
                sender, recipients = None, []
                self.reply("250 OK")
            elif verb == "NOOP":
                self.reply("250 OK")
            elif verb == "QUIT":
                self.reply("221 Bye")
                return
            else:
                self.reply("502 Command not implemented")

    @staticmethod
    def store(sender, recipients, message):
        os.makedirs(FOLDER, exist_ok=True)
        name = "%s-%d.eml" % (time.strftime("%Y%m%d-%H%M%S"), next(COUNTER))
        envelope = "X-Envelope-From: %s\r\nX-Envelope-To: %s\r\n" % (sender, ", ".join(recipients))
        temp = os.path.join(FOLDER, "." + name)
        with open(temp, "wb") as f:
            f.write(envelope.encode("utf-8") + message)
        os.replace(temp, os.path.join(FOLDER, name))


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


if __name__ == "__main__":
    with Server(("127.0.0.1", PORT), Session) as server:
        server.serve_forever()
