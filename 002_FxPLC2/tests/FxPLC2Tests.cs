using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace FxPLC2.Tests
{
    // A socat serial line pair in a temporary folder, with the PLC stand-in serving its end B and
    // FX_PLC2 open on its end A. A pair serves one opening of A: after .NET closes a pseudo-terminal,
    // opening it again fails.
    public sealed class PlcLine : IDisposable
    {
        public readonly string Folder = Directory.CreateTempSubdirectory("fxplc2-").FullName;
        public readonly FX_PLC2 Plc = new FX_PLC2();
        private readonly Process Socat;
        private readonly Process StandIn;

        public PlcLine()
        {
            // FX_PLC2 waits only about 100 ms for a reply, which its port hands on through the
            // thread pool: keep threads ready so that the test runner's own work never starves it.
            ThreadPool.SetMinThreads(16, 16);
            Socat = StartSocat(Folder);
            var start = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true };
            start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "FxPlc.dll"));
            start.ArgumentList.Add(Path.Combine(Folder, "B"));
            StandIn = Process.Start(start);
            StandIn.StandardOutput.ReadLine();
            Assert.True(Plc.Open(Path.Combine(Folder, "A")));
        }

        public static Process StartSocat(string folder)
        {
            var socat = Process.Start("socat", $"pty,raw,echo=0,link={folder}/A pty,raw,echo=0,link={folder}/B");
            for (int i = 0; i < 500 && !(File.Exists(Path.Combine(folder, "A")) && File.Exists(Path.Combine(folder, "B"))); i++)
                Thread.Sleep(10);
            return socat;
        }

        public void Dispose()
        {
            Plc.Close();
            StandIn.Kill();
            Socat.Kill();
            StandIn.WaitForExit();
            Socat.WaitForExit();
            Directory.Delete(Folder, true);
        }
    }

    public class FxPLC2Tests : IClassFixture<PlcLine>
    {
        private readonly PlcLine Line;

        public FxPLC2Tests(PlcLine line) => Line = line;

        private FX_PLC2 Plc => Line.Plc;

        [Fact]
        public void RegistersWrittenAreReadBack()
        {
            // A negative value is written as its 16-bit two's complement.
            int[] written = { 7, 0x1234, -2, 300 };
            Assert.True(Plc.Write_D(10, 4, ref written));
            var read = new int[4];
            Assert.True(Plc.Read_D(10, 4, ref read));
            Assert.Equal(new[] { 7, 0x1234, 0xFFFE, 300 }, read);
            // Each register is two bytes: D11 is the second value written.
            var one = new int[1];
            Assert.True(Plc.Read_D(11, 1, ref one));
            Assert.Equal(0x1234, one[0]);
        }

        [Fact]
        public void RelayIsForcedOnAndOff()
        {
            bool value = false;
            Plc.Set_M(19, true);
            Assert.True(Plc.Read_M(19, ref value));
            Assert.True(value);
            Assert.True(Plc.Read_M(18, ref value));
            Assert.False(value);
            Plc.Set_M(19, false);
            value = true;
            Assert.True(Plc.Read_M(19, ref value));
            Assert.False(value);
        }

        [Fact]
        public void LengthsOutsideOneToSixteenAreRefused()
        {
            var plc = new FX_PLC2();
            var values = new int[17];
            Assert.False(plc.Read_D(0, 0, ref values));
            Assert.False(plc.Read_D(0, 17, ref values));
            Assert.False(plc.Write_D(0, 0, ref values));
            Assert.False(plc.Write_D(0, 17, ref values));
        }

        [Fact]
        public void OpenOfAMissingPortFails()
        {
            Assert.False(new FX_PLC2().Open(Path.Combine(Line.Folder, "missing")));
        }

        [Fact]
        public void ReadWithNothingAnsweringFailsAndCloseClosesThePort()
        {
            string folder = Path.Combine(Line.Folder, "silent");
            Directory.CreateDirectory(folder);
            using var socat = PlcLine.StartSocat(folder);
            var plc = new FX_PLC2();
            Assert.True(plc.Open(Path.Combine(folder, "A")));
            var values = new int[2];
            Assert.False(plc.Read_D(0, 2, ref values));
            plc.Close();
            Assert.False(plc.Plc.IsOpen);
            socat.Kill();
        }
    }
}
