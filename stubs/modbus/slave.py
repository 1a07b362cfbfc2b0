"""A stand-in Modbus device for trying and testing the program's direct mode.

Run with Debian's python3-pymodbus 3.0 (and python3-serial for rtu):
    /usr/bin/python3 slave.py tcp|udp HOST PORT
    /usr/bin/python3 slave.py rtu DEVICE BAUD
It answers every unit id with 100 holding registers (1000+i), 100 input registers (2000+i),
100 coils (1,0,1,0...) and 100 discrete inputs (all 1) at addresses 0..99; other addresses get
an exception reply. The serial line is 8N1. For rtu over a pty pair:
    socat -d -d pty,raw,echo=0 pty,raw,echo=0
"""
import sys

from pymodbus.datastore import ModbusSequentialDataBlock, ModbusServerContext, ModbusSlaveContext
from pymodbus.server import StartSerialServer, StartTcpServer, StartUdpServer
from pymodbus.transaction import ModbusRtuFramer

store = ModbusSlaveContext(
    hr=ModbusSequentialDataBlock(0, [1000 + i for i in range(100)]),
    ir=ModbusSequentialDataBlock(0, [2000 + i for i in range(100)]),
    co=ModbusSequentialDataBlock(0, [1 - i % 2 for i in range(100)]),
    di=ModbusSequentialDataBlock(0, [1] * 100),
    zero_mode=True,
)
context = ModbusServerContext(slaves=store, single=True)

mode = sys.argv[1] if len(sys.argv) == 4 else ""
if mode == "tcp":
    StartTcpServer(context=context, address=(sys.argv[2], int(sys.argv[3])), allow_reuse_address=True)
elif mode == "udp":
    StartUdpServer(context=context, address=(sys.argv[2], int(sys.argv[3])))
elif mode == "rtu":
    StartSerialServer(context=context, framer=ModbusRtuFramer, port=sys.argv[2], baudrate=int(sys.argv[3]))
else:
    sys.exit("usage: slave.py tcp|udp HOST PORT | slave.py rtu DEVICE BAUD")
