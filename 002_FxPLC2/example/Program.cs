// Opens the port named on the command line, writes D10 to D12 and reads them back, forces M5 on and
// reads it, then closes. Usage: FxPLC2.Example PORT
using System;
using FxPLC2;

if (args.Length != 1)
{
    Console.Error.WriteLine("usage: FxPLC2.Example PORT");
    return 2;
}
var plc = new FX_PLC2();
if (!plc.Open(args[0])) return 1;
int[] written = { 100, 0x1234, 65535 };
Console.WriteLine($"Write_D D10-D12: {plc.Write_D(10, 3, ref written)}");
var read = new int[3];
Console.WriteLine($"Read_D D10-D12: {plc.Read_D(10, 3, ref read)}, {string.Join(" ", read)}");
plc.Set_M(5, true);
bool relay = false;
Console.WriteLine($"Read_M M5: {plc.Read_M(5, ref relay)}, {relay}");
plc.Close();
return 0;
