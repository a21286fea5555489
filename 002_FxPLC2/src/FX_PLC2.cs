/*
 * Drives a PLC over a serial link using a text protocol: each command is built as hex characters,
 * ended with ETX, given a two-digit checksum, prefixed with STX and written to the port. The
 * caller then polls for about 100 one-millisecond sleeps until Plc_DataReceived sets FlgFinish.
 * The handler reads the ReceivedBytesThreshold each command sets to choose how to parse the reply,
 * storing words in Result and success in FlgResult. Open must run before any read or write, since
 * every command uses Plc.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using System.IO.Ports;

namespace FxPLC2 {

    public class FX_PLC2
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        [AccessedThroughProperty("Plc")]
        private SerialPort _Plc;
        private bool FlgFinish;
        private bool FlgResult;
        private int[] Result;
        public FX_PLC2() => Result = new int[16];

        /// <summary>
        /// The synchronized setter detaches the handler from the old port before attaching it to
        /// the new one; removal works with a fresh delegate because delegates compare equal by
        /// target and method.
        /// </summary>
        public virtual SerialPort Plc { get => _Plc; [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                SerialDataReceivedEventHandler handler = new SerialDataReceivedEventHandler(Plc_DataReceived);
                if (_Plc != null) _Plc.DataReceived -= handler;
                _Plc = value;
                if (_Plc != null) _Plc.DataReceived += handler;
        } }

        public bool Open(string Com)
        {
            bool ReturnValue;
            try
            {
                // 9600 baud, even parity, 7 data bits, one stop bit; on any failure a message box
                // is shown and false is returned.
                Plc = new SerialPort(Com, 9600, Parity.Even, 7, StopBits.One);
                Plc.Open();
                ReturnValue = true;
            }
            catch (Exception)
            {
                Interaction.MsgBox("料笼A通讯失败");
                ReturnValue = false;
            }
            return ReturnValue;
        }

        public void Close()
        {
            Plc.Close();
        }

        /// <summary>
        /// Reads Length words starting at word Number, between 1 and 16 inclusive, which matches
        /// the size of Result.
        /// </summary>
        public bool Read_D(int Number, int Length, ref int[] Values)
        {
            if (Length > 16 | Length < 1) return false;
            else
            {
                string Trans = "0";
                // Word Number maps to byte address 0x1000 + 2 * Number, so Number 10 gives "1014",
                // and three words give a byte count of "06".
                Trans += Hexs(0x1000+ 2 * Number, 4);
                Trans += Hexs(Length * 2, 2);
                Trans += "\u0003";
                SumCheck(ref Trans);
                Trans = "\u0002" + Trans;
                // The reply holds STX, four hex characters per word, ETX and two checksum
                // characters, so three words give 3 * 4 + 4 = 16; this value also sends the
                // handler to its default branch.
                Plc.ReceivedBytesThreshold = Length * 4 + 4;
                Plc.Write(Trans);
                FlgResult = false;
                FlgFinish = false;
                int Watch = 0;
                while(!FlgFinish & Watch < 100)
                {
                    System.Threading.Thread.Sleep(1);
                    Watch++;
                }
                // Values is filled from Result even after a timeout, so it then holds whatever
                // Result held before.
                for(int i = 0; i < Length; i++)
                {
                    Values[i] = Result[i];
                }
                return FlgResult;
            }
        }
       
        public bool Write_D(int Number, int Length, ref int[] Values)
        {
            if (Length > 16 | Length < 1) return false;
            else
            {
                string Trans = "1";
                Trans += Hexs(0x1000 + 2 * Number, 4);
                Trans += Hexs(Length * 2, 2);
                string Tmp;
                Int32 Watch;
                for(int i = 0; i < Length; i++)
                {
                    Tmp = Hexs(Values[i], 4);
                    // Each word is sent low byte first: 0x1234 becomes "34" then "12".
                    Trans = Trans + Strings.Mid(Tmp, 3, 2);
                    Trans = Trans + Strings.Mid(Tmp, 1, 2);
                }
                Trans = Trans + "\u0003";
                SumCheck(ref Trans);
                Trans = "\u0002" + Trans;
                // A threshold of 1 tells the handler to expect a single ACK character.
                Plc.ReceivedBytesThreshold = 1;
                Plc.Write(Trans);
                FlgResult = false;
                FlgFinish = false;
                Watch = 0;
                while(!FlgFinish & Watch < 100)
                {
                    System.Threading.Thread.Sleep(1);
                    Watch = Watch + 1;
                }
                return FlgResult;
            }
        }

        public bool Read_M(int Number, ref bool Value)
        {
            string Trans = "0";
            // Bit Number sits in byte 256 + Number / 8, so Number 13 reads byte 257 ("0101"), one
            // byte long.
            Trans += Hexs(256 + Number / 8, 4);
            Trans += Hexs(1, 2);
            Trans += "\u0003";
            SumCheck(ref Trans);
            Trans = "\u0002" + Trans;
            Plc.ReceivedBytesThreshold = 6;
            Plc.Write(Trans);
            FlgResult = false;
            FlgFinish = false;
            int Watch = 0;
            while (!FlgFinish & Watch < 100)
            {
                System.Threading.Thread.Sleep(1);
                Watch = Watch + 1;
            }
            // The bit within that byte is Number % 8; for Number 13 the mask is 2^5 = 32.
            if ((Result[0] & (long) Math.Round(Math.Pow(2, Number % 8))) == 0)
                Value = false;
            else
            {
                Value = true;
            }
            return FlgResult;

        }

        public void Set_M(int Number, bool OnOff)
        {
            string Trans;
            if(OnOff)
                Trans = "7";
            else
            {
                Trans = "8";
            }

            // Bit address 0x800 + Number goes low byte first, so Number 5 is sent as "05" then
            // "08"; command "7" sets the bit and "8" clears it.
            string Tmp = Hexs(0x800 + Number, 4);
            Trans = Trans + Strings.Mid(Tmp, 3, 2);
            Trans = Trans + Strings.Mid(Tmp, 1, 2);
            Trans = Trans + "\u0003";
            SumCheck(ref Trans);
            Trans = "\u0002" + Trans;
            Plc.ReceivedBytesThreshold = 1;
            Plc.Write(Trans);
            FlgResult = false;
            FlgFinish = false;
            int Watch = 0;
            while(!FlgFinish & Watch < 100)
            {
                System.Threading.Thread.Sleep(1);
                Watch++;
            }
        }

        private string Hexs(int Value, int Length)
        {
            // Left-pads with zeros, so Hexs(26, 4) gives "001A".
            string Tmp = Conversion.Hex(Value);
            while(Tmp.Length < Length)
            {
                Tmp = "0" + Tmp;
            }
            if(Tmp.Length > Length)
            {
                // Values too wide, such as negative ones, keep their rightmost Length digits.
                Tmp = Strings.Right(Tmp, Length);
            }
            return Tmp;
        }
        private void SumCheck(ref string Str)
        {
            int i;
            int Sum = 0;
            string Tmp;

            // The sum runs over everything built so far, including the ETX but not the STX, which
            // is added afterwards; only the last two hex digits are appended.
            for(i = 1; i <= Str.Length; i++)
            {
                Sum = Sum + Strings.Asc(Strings.Mid(Str, i, 1));
            }
            Tmp = Conversion.Hex(Sum);
            Str = Str + Strings.Mid(Tmp, Tmp.Length - 1, 2);
        }

        private bool CheckSum(string Str)
        {
            string Tmp;
            Int32 i;
            Int32 Sum = 0;
            // Skips the leading STX and the two trailing checksum characters, so the sum covers
            // the data and ETX just as SumCheck computed it.
            for(i = 2; i <= Str.Length - 2; i++)
            {
                Sum = Sum + Strings.Asc(Strings.Mid(Str, i, 1));
            }
            Tmp = Conversion.Hex(Sum);
            if(Strings.Mid(Tmp, Tmp.Length - 1, 2) == Strings.Mid(Str, Str.Length - 1, 2))
                return true;
            else
            {
                return false;
            }
        }

        private void Plc_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            int i;
            string Receive;
            Receive = Plc.ReadExisting();
            // The threshold set by the last command selects the reply format.
            switch (Plc.ReceivedBytesThreshold)
            {
                case 1:
                    if(Receive == "\u0006")
                        FlgResult = true;
                    break;
                case 6:
                    if(CheckSum(Receive))
                    {
                        // A single byte comes back as two hex characters after the STX.
                        Result[0] = Convert.ToInt16(Strings.Mid(Receive, 2, 2), 16);
                        FlgResult = true;
                    }
                    break;
                default:
                    if(CheckSum(Receive))
                    {
                        i = 0;
                        // Each word is four hex characters, low byte first: "3412" gives 0x34 +
                        // 0x12 * 256 = 0x1234. For a 16-character reply, j takes the values 2, 6
                        // and 10.
                        for(int j = 2; j <= Receive.Length - 6; j += 4)
                        {
                            Result[i] = Convert.ToInt16(Strings.Mid(Receive, j, 2), 16) +
                                        Convert.ToInt16(Strings.Mid(Receive, j + 2, 2), 16) * 256;
                            i = i + 1;
                        }
                        FlgResult = true;
                    }
                    break;
            }

            // Set whether or not parsing succeeded, so the waiting loop ends as soon as any reply
            // arrives.
            FlgFinish = true;
        }

    }
}
