' Saves KEY as a plain line and VALUE as an encoded line into FILE, then looks VALUE up by KEY.
' Usage: mono Example.exe FILE KEY VALUE
Module Program
    Sub Main(args As String())
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: Example.exe FILE KEY VALUE")
            Environment.Exit(2)
        End If
        Dim Password As String = (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913
        Dim Files As New Dispose_File.Handle_File
        Files.SaveDataLine(Password, args(0), args(1), False)
        Files.SaveDataLine(Password, args(0), args(2), True)
        Dim Value As String = Nothing
        Files.LoadDataLineWithCondition(Password, args(0), Value, args(1), True)
        Console.WriteLine(Value)
    End Sub
End Module
