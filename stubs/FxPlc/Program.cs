// Stand-in for a Mitsubishi FX PLC on the far end of a serial line, for machines without one.
// Usage: FxPlc PORT. It opens PORT at 9600 baud, 7 data bits, even parity, one stop bit, keeps the
// PLC's memory as bytes and answers each frame at once:
//   STX '0' AAAA NN ETX SS       read NN bytes from address AAAA: STX, the bytes in hex, ETX, SS
//   STX '1' AAAA NN DD.. ETX SS  write the NN bytes DD.. from address AAAA: ACK
//   STX '7' LLHH ETX SS          force bit N = 0xHHLL - 0x800 on, that is bit N%8 of byte 0x100+N/8: ACK
//   STX '8' LLHH ETX SS          force the same bit off: ACK
// SS is the last two hex digits of the sum of the characters after STX up to and including ETX.
// A frame with a wrong SS or an unknown command gets NAK.
using System;
using System.IO.Ports;
using System.Linq;
using System.Text;

if (args.Length != 1)
{
    Console.Error.WriteLine("usage: FxPlc PORT");
    return 2;
}
var memory = new byte[0x10000];
using var port = new SerialPort(args[0], 9600, Parity.Even, 7, StopBits.One);
port.Open();
Console.WriteLine($"FX PLC stand-in serving {args[0]}");
while (true)
{
    while (port.ReadByte() != 2) { }
    var frame = new StringBuilder();
    for (int c = port.ReadByte(); c != 3; c = port.ReadByte()) frame.Append((char)c);
    frame.Append('\u0003');
    string sum = $"{(char)port.ReadByte()}{(char)port.ReadByte()}";
    string body = frame.ToString();
    int Hex(int at, int length) => Convert.ToInt32(body.Substring(at, length), 16);
    if (Sum(body) != sum)
    {
        port.Write("\u0015");
        continue;
    }
    switch (body[0])
    {
        case '0':
            var reply = new StringBuilder();
            for (int i = 0; i < Hex(5, 2); i++) reply.Append(memory[Hex(1, 4) + i].ToString("X2"));
            reply.Append('\u0003');
            port.Write("\u0002" + reply + Sum(reply.ToString()));
            break;
        case '1':
            for (int i = 0; i < Hex(5, 2); i++) memory[Hex(1, 4) + i] = (byte)Hex(7 + 2 * i, 2);
            port.Write("\u0006");
            break;
        case '7':
        case '8':
            int bit = Hex(3, 2) * 256 + Hex(1, 2) - 0x800;
            byte mask = (byte)(1 << bit % 8);
            if (body[0] == '7') memory[0x100 + bit / 8] |= mask;
            else memory[0x100 + bit / 8] &= (byte)~mask;
            port.Write("\u0006");
            break;
        default:
            port.Write("\u0015");
            break;
    }
}

static string Sum(string text) => (text.Sum(c => c) & 0xFF).ToString("X2");
