# Stand-in for the WBC board: the other end of the pty that socat makes. It reads the commands,
# which come with no line end, answers each with its reply and CR LF, and prints what it received
# to stderr.
import os
import sys

REPLIES = {b"hello": b"yippy", b"shutdown": b"OK", b"ping?": b"pong", b"WBCoff": b"manual",
           b"WBCon": b"auto", b"ver": b"CyneNia WBC stand-in hw 1.0 fw 1.0"}

buf = b""
while True:
    data = os.read(0, 256)
    if not data:
        break
    buf += data
    for command, reply in REPLIES.items():
        if buf.endswith(command):
            print("received: " + command.decode(), file=sys.stderr, flush=True)
            os.write(1, reply + b"\r\n")
            buf = b""
