#!/usr/bin/python3
"""Stand-in for the Modbus device: one slave on Debian's python3-pymodbus that answers any unit.

    modbus_slave.py rtu|ascii DEVICE    on a serial device, 19200 baud, 8 data bits, no parity
    modbus_slave.py tcp                 on 127.0.0.1 port 502

It holds 200 coils, discrete inputs, holding and input registers from address 0. Coils and
holding registers start at 0, input register N holds 1000 + 7 * N and discrete inputs are on at
odd addresses. On a serial line unit 0 is a broadcast that gets no reply.
"""
import sys

from pymodbus.datastore import ModbusSequentialDataBlock, ModbusServerContext, ModbusSlaveContext
from pymodbus.server import StartSerialServer, StartTcpServer
from pymodbus.transaction import ModbusAsciiFramer, ModbusRtuFramer

SIZE = 200

device = ModbusSlaveContext(
    co=ModbusSequentialDataBlock(0, [0] * SIZE),
    di=ModbusSequentialDataBlock(0, [n % 2 for n in range(SIZE)]),
    hr=ModbusSequentialDataBlock(0, [0] * SIZE),
    ir=ModbusSequentialDataBlock(0, [1000 + 7 * n for n in range(SIZE)]),
    zero_mode=True,
)
context = ModbusServerContext(slaves=device, single=True)

mode = sys.argv[1]
if mode == "tcp":
    StartTcpServer(context=context, address=("127.0.0.1", 502))
else:
    framer = ModbusRtuFramer if mode == "rtu" else ModbusAsciiFramer
    StartSerialServer(context=context, framer=framer, port=sys.argv[2], baudrate=19200,
                      bytesize=8, parity="N", stopbits=1, broadcast_enable=True)
