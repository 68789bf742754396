#!/usr/bin/env python3
# Stand-in for the scale on a serial port (a device, not rebuilt): it opens a pseudo-terminal,
# links PATH to it and speaks PROTOCOL (CAS or Continous) with WEIGHT.
# Usage: python3 stubs/scale.py PATH PROTOCOL WEIGHT
import fcntl, os, pty, struct, sys, termios, time, tty

path, protocol, weight = sys.argv[1], sys.argv[2], float(sys.argv[3])
master, slave = pty.openpty()
tty.setraw(slave)  # the slave stays open, so the link outlives each open by the program
if os.path.lexists(path):
    os.unlink(path)
os.symlink(os.ttyname(slave), path)


def cas_frame():
    # SOH STX STA SIGN W5..W0 UN1 UN2 BCC ETX EOT; BCC is the XOR of STA..UN2
    body = ("S" + ("-" if weight < 0 else " ") + f"{abs(weight):.3f}"[:6].rjust(6) + "kg").encode()
    bcc = 0
    for b in body:
        bcc ^= b
    return b"\x01\x02" + body + bytes([bcc, 0x03, 0x04])


while True:
    if protocol == "CAS":
        for b in os.read(master, 64):
            if b == 0x05:
                os.write(master, b"\x06")
            elif b == 0x11:
                os.write(master, cas_frame())
    else:
        # drop what nobody read, so an open port gets fresh lines
        if struct.unpack("i", fcntl.ioctl(slave, termios.FIONREAD, b"\0\0\0\0"))[0] > 256:
            termios.tcflush(slave, termios.TCIFLUSH)
        os.write(master, f"ST,GS,{weight:+08.2f}kg\r\n".encode())
        time.sleep(0.1)
