// Stand-in for Microsoft.VisualBasic.Interaction.MsgBox, which on .NET for Linux throws "Method
// requires System.Windows.Forms". Compiled into the FxPLC2 project, where it is found before the
// runtime's Interaction: it writes the prompt to standard error and answers OK.
using System;
using Microsoft.VisualBasic;

namespace FxPLC2
{
    internal static class Interaction
    {
        public static MsgBoxResult MsgBox(object Prompt)
        {
            Console.Error.WriteLine(Prompt);
            return MsgBoxResult.Ok;
        }
    }
}
