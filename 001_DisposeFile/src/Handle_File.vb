Imports System.Text
Imports System.IO
''' <summary>
''' Wraps file input/output and MSI install and uninstall behind a gate that each public method
''' checks: Password must match a number computed from today's year, month and day, otherwise the
''' method does nothing or returns False. The byte methods read, overwrite or append raw bytes. The
''' line methods append or read text lines and can pass each line through Encryption_String or
''' Decryption_String, which turn ASCII text into UTF-16 bytes, put a random byte at index 1 and
''' reverse the array. InstallFile and UnitallFile run msiexec and poll for a marker file appearing
''' or disappearing. The only shared state is the Random instance behind the random byte.
''' </summary>
Public Class Handle_File

#Region "Define"
    ''' <summary>
    ''' One instance is kept for the object's lifetime, so repeated calls draw from one sequence
    ''' instead of building a new generator each time.
    ''' </summary>
    Private Randm As Random = New Random

#End Region

#Region "Data"

    ''' <summary>
    ''' The caller must allocate Value beforehand; a single Read fills at most Value.Length bytes,
    ''' and ValueLength receives the count actually read, which is 0 for a newly created empty file.
    ''' If the gate fails, both ByRef arguments are left untouched.
    ''' </summary>
    Public Sub ReadFileByte(Password As String, FilePath As String, ByRef Value As Byte(), ByRef ValueLength As Integer)
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Exit Sub
        ' Opening with OpenOrCreate and closing again guarantees the file exists, so the read-only
        ' open below finds a file; a missing path becomes an empty file.
        With New FileStream(FilePath, FileMode.OpenOrCreate)
            .Close()
            .Dispose()
        End With
        With New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            ValueLength = .Read(Value, 0, Value.Length)
            .Close()
            .Dispose()
        End With
    End Sub
    ''' <summary>
    ''' Replaces the file with the first ValueLength bytes of Value and returns True when the file
    ''' exists afterwards.
    ''' </summary>
    Public Function SaveFileByte(Password As String, FilePath As String, Value As Byte(), ValueLength As Integer) As Boolean
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Return False
        Dim validate_status As Boolean = False
        If File.Exists(FilePath) Then File.Delete(FilePath)
        Threading.Thread.Sleep(100)
        With New FileStream(FilePath, FileMode.Create)
            .Write(Value, 0, ValueLength)
            .Close()
            .Dispose()
        End With
        Threading.Thread.Sleep(100)
        ' The result reflects only whether the file exists, not its content; a write error would
        ' throw before this point.
        If File.Exists(FilePath) Then
            validate_status = True
        Else
            validate_status = False
        End If
        Return validate_status
    End Function
    ''' <summary>
    ''' Unlike the other methods, this one uses a positive test, so a password mismatch silently
    ''' skips all work.
    ''' </summary>
    Public Sub SaveDataByte(Password As String, FilePath As String, Value As Byte(), ValueLength As Integer)
        If Password = (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then
            With New FileStream(FilePath, FileMode.OpenOrCreate)
                .Close()
                .Dispose()
            End With

            ' Append positions the stream at the end, so repeated calls concatenate their bytes.
            With New FileStream(FilePath, FileMode.Append)
                .Write(Value, 0, ValueLength)
                .Close()
                .Dispose()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Appends the first ValueLength strings of Value, one per line.
    ''' </summary>
    Public Sub SaveDataAllLine(Password As String, FilePath As String, Value As String(), ValueLength As Integer, CodeSwitch As Boolean)
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Exit Sub
        With New FileStream(FilePath, FileMode.OpenOrCreate)
            .Close()
            .Dispose()
        End With
        Dim F_S As FileStream = New FileStream(FilePath, FileMode.Append)
        Dim S_W As StreamWriter = New StreamWriter(F_S)
        ' Clamps the count to the array size: ValueLength 10 with a 4-element array writes 4
        ' lines, and zero or a negative count writes none.
        If ValueLength >= Value.Length Then ValueLength = Value.Length
        For Current_Data As Integer = 0 To ValueLength - 1
            ' The encoded string is stored back into the caller's array element, so the caller
            ' sees encoded values after the call.
            If CodeSwitch = True Then Value(Current_Data) = Encryption_String((Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913, Value(Current_Data))
            S_W.WriteLine(Value(Current_Data))
        Next
        ' Closing the writer first flushes its buffered lines into the stream before the stream
        ' itself is closed.
        S_W.Close()
        S_W.Dispose()
        F_S.Close()
        F_S.Dispose()
    End Sub
    Public Sub SaveDataLine(Password As String, FilePath As String, Value As String, CodeSwitch As Boolean)
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Exit Sub
        With New FileStream(FilePath, FileMode.OpenOrCreate)
            .Close()
            .Dispose()
        End With

        Dim F_S As FileStream = New FileStream(FilePath, FileMode.Append)
        Dim S_W As StreamWriter = New StreamWriter(F_S)
        If CodeSwitch = True Then Value = Encryption_String((Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913, Value)
        S_W.WriteLine(Value)
        S_W.Close()
        S_W.Dispose()
        F_S.Close()
        F_S.Dispose()
    End Sub
    ''' <summary>
    ''' Reads every line into Value starting at index 0, and ValueLength receives the number of
    ''' lines read. Value must already be an array, because its Length is read. Slots beyond
    ''' ValueLength keep their old content. For example, a 2-element array and a 3-line file grow to
    ''' 3 elements and give ValueLength 3.
    ''' </summary>
    Public Sub LoadDataAllLine(Password As String, FilePath As String, ByRef Value As String(), ByRef ValueLength As Integer, CodeSwitch As Boolean)

        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Exit Sub
        With New FileStream(FilePath, FileMode.OpenOrCreate)
            .Close()
            .Dispose()
        End With
        Dim Data As String

        Dim indexData As Integer = 0 : With New StreamReader(FilePath)
            While True
                Data = .ReadLine

                If Data Is Nothing Then Exit While

                If CodeSwitch = True Then Data = Decryption_String((Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913, Data)
                ' ReDim Preserve with upper bound indexData adds exactly one slot while keeping
                ' the earlier lines.
                If indexData >= Value.Length Then ReDim Preserve Value(indexData)
                Value(indexData) = Data
                indexData += 1
            End While

            ValueLength = indexData

            .Close()
            .Dispose()
        End With
    End Sub
    ''' <summary>
    ''' Treats the file as key and value pairs on consecutive lines: it finds the first line equal
    ''' to Condition and returns the line after it. If nothing matches, Value keeps its previous
    ''' content. If the match is the last line and CodeSwitch is off, Value becomes Nothing.
    ''' </summary>
    Public Sub LoadDataLineWithCondition(Password As String, FilePath As String, ByRef Value As String, Condition As String, CodeSwitch As Boolean)
        Dim Data As String
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Exit Sub
        With New FileStream(FilePath, FileMode.OpenOrCreate)
            .Close()
            .Dispose()
        End With

        With New StreamReader(FilePath)
            While True
                Data = .ReadLine
                If Data Is Nothing Then Exit While
                If Data = Condition Then
                    Data = .ReadLine
                    If CodeSwitch = True Then Data = Decryption_String((Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913, Data)
                    Value = Data
                    Exit While
                End If
            End While
            .Close()
            .Dispose()
        End With

    End Sub

#End Region

#Region "PAGEMAIN"

    ''' <summary>
    ''' Uninstalls the MSI product ProCode and uses the existence of SoftFilePath as the marker. If
    ''' the file is already absent, it returns True at once. Otherwise it launches msiexec and
    ''' polls, relaunching on each retry.
    ''' </summary>
    Public Function UnitallFile(Password As String, SoftFilePath As String, ProCode As String) As Boolean
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Return False
        Dim validate_status As Boolean = False
        Dim retry_count As Integer = 0
        Dim launcher_turn As Integer = 0
        Dim result_status As Boolean
        If Not File.Exists(SoftFilePath) Then
            validate_status = True : Return True
        Else

            Threading.Thread.Sleep(100)

            ' Quotes are stripped from ProCode so it stays inside the surrounding quotes. Shell
            ' does not wait, so success is judged only by the polling below.
            Shell("msiexec /x """ & Replace(ProCode, """", "") & """ /passive", AppWinStyle.MinimizedFocus, False, -1)
            Threading.Thread.Sleep(10000)

            While True
                If Not File.Exists(SoftFilePath) Then
                    Exit While
                Else
                    Threading.Thread.Sleep(10000)
                    ' Trace: after the first 10 s wait, each check that still finds the file
                    ' sleeps 10 s and increments retry_count from 0 through 6, giving seven
                    ' relaunches. The eighth such check exceeds 6, and Exit Function returns the
                    ' default False. That is roughly 90 s in all.
                    If retry_count <= 6 Then
                        retry_count += 1
                    Else
                        validate_status = False
                        result_status = False
                        Exit Function

                    End If

                    ' Retries alternate between Shell and a hidden cmd.exe that receives the
                    ' msiexec command on its standard input.
                    If launcher_turn = 0 Then
                        launcher_turn = 1
                        Shell("msiexec /x """ & Replace(ProCode, """", "") & """ /passive", AppWinStyle.MinimizedFocus, False, -1)
                    ElseIf launcher_turn = 1 Then
                        launcher_turn = 0
                        With New Process
                            With .StartInfo
                                .FileName = "cmd.exe"
                                .UseShellExecute = False
                                .RedirectStandardInput = True
                                .RedirectStandardOutput = True
                                .RedirectStandardError = True
                                .CreateNoWindow = True
                            End With

                            .Start()
                            Threading.Thread.Sleep(100)

                            .StandardInput.WriteLine("msiexec /x """ & Replace(ProCode, """", "") & """ /passive")
                            Threading.Thread.Sleep(100)

                            ' Only the Process object is released here; whether the uninstall
                            ' worked is decided by the next file check.
                            .Close()
                            .Dispose()
                        End With
                    End If
                End If
            End While
            validate_status = True
            result_status = True
        End If
        Return result_status
    End Function

    ''' <summary>
    ''' Mirrors UnitallFile for installation: it returns True at once if SoftFilePath exists, and
    ''' otherwise runs msiexec on SetupFilePath and polls until the file appears. It uses the same
    ''' eight-launch schedule but gives up with Exit While and returns False.
    ''' </summary>
    Public Function InstallFile(Password As String, SoftFilePath As String, SetupFilePath As String) As Boolean
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Return False
        Dim validate_status As Boolean = False
        Dim retry_count As Integer = 0
        Dim launcher_turn As Integer = 0
        Dim result_status As Boolean
        If File.Exists(SoftFilePath) Then
            validate_status = True : Return True
        Else

            Threading.Thread.Sleep(100)

            Shell("msiexec /i """ & Replace(SetupFilePath, """", "") & """ /passive", AppWinStyle.MinimizedFocus, False, -1)
            Threading.Thread.Sleep(10000)

            While True
                If File.Exists(SoftFilePath) Then
                    validate_status = True
                    result_status = True
                    Exit While
                Else
                    Threading.Thread.Sleep(10000)
                    If retry_count <= 6 Then
                        retry_count += 1
                    Else
                        validate_status = False
                        result_status = False
                        Exit While
                    End If

                    If launcher_turn = 0 Then
                        launcher_turn = 1
                        Shell("msiexec /i """ & Replace(SetupFilePath, """", "") & """ /passive", AppWinStyle.MinimizedFocus, False, -1)
                    ElseIf launcher_turn = 1 Then
                        launcher_turn = 0
                        With New Process
                            With .StartInfo
                                .FileName = "cmd.exe"
                                .UseShellExecute = False
                                .RedirectStandardInput = True
                                .RedirectStandardOutput = True
                                .RedirectStandardError = True
                                .CreateNoWindow = True
                            End With

                            .Start()
                            Threading.Thread.Sleep(100)

                            .StandardInput.WriteLine("msiexec /i """ & Replace(SetupFilePath, """", "") & """ /passive")
                            Threading.Thread.Sleep(100)

                            .Close()
                            .Dispose()
                        End With
                    End If
                End If
            End While
        End If
        Return result_status
    End Function

#End Region

#Region "Lock Solid"

    ''' <summary>
    ''' On a gate mismatch, the literal text "Password Error" is returned in place of the encoded
    ''' value.
    ''' </summary>
    Private Function Encryption_String(Password As String, Value As String) As String
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Return "Password Error"
        ' Characters outside ASCII become '?' here. Example: "AB" gives ASCII 65,66, then UTF-16
        ' bytes 65,0,66,0, then 65,r,66,0 with random r, reversed to 0,66,r,65, and finally read
        ' back as two UTF-16 characters.
        Return Encoding.Unicode.GetString(Code_Lock(Encoding.ASCII.GetBytes(Value)))
    End Function
    Private Function Decryption_String(Password As String, Value As String) As String
        If Password <> (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913 Then Return "Password Error"
        Return Encoding.ASCII.GetString(Code_UnLock(Encoding.Unicode.GetBytes(Value)))
    End Function

    Private Function Code_Lock(ByRef Value As Byte()) As Byte()
        Dim WorkValue As Byte()

        WorkValue = Encoding.Unicode.GetBytes(Encoding.ASCII.GetString(Value))

        ' Index 1 is the high byte of the first character and is 0 for ASCII text, so overwriting
        ' it with a random value is undone in Code_UnLock by writing 0 back. An empty string
        ' yields an empty array and is left unchanged.
        If WorkValue.Length > 1 Then WorkValue(1) = GetRandomNumber()
        ReverseData(WorkValue)

        Return WorkValue
    End Function
    Private Function Code_UnLock(ByRef Value As Byte()) As Byte()
        Dim WorkValue As Byte()

        ' WorkValue is the same array as Value, so the in-place reversal also changes the caller's
        ' array.
        WorkValue = Value
        ReverseData(WorkValue)
        ' Reversal puts the first character's high byte back at index 1, so zeroing it here
        ' restores the original ASCII character.
        If WorkValue.Length > 1 Then WorkValue(1) = 0

        Return Encoding.ASCII.GetBytes(Encoding.Unicode.GetString(WorkValue))
    End Function

    Private Sub ReverseData(ByRef Value As Byte())
        Array.Reverse(Value)
    End Sub
    ''' <summary>
    ''' Sorts the bytes in place in ascending order.
    ''' </summary>
    Private Sub SortData(ByRef Value As Byte())
        Array.Sort(Of Byte)(Value)
    End Sub
    ''' <summary>
    ''' Next has an exclusive upper bound, so results range from 1 to 253, which always fits in a
    ''' byte and is never 0.
    ''' </summary>
    Private Function GetRandomNumber()
        Randomize()
        Return Randm.Next(1, 254)
    End Function
    ''' <summary>
    ''' Mid with only a start position returns the rest of the string from that point; a start of
    ''' 50, for example, gives "XYZ". Starts range from 1 to 51.
    ''' </summary>
    Private Function GetRandomLetter()
        Randomize()
        Return Mid("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ", Randm.Next(1, 52))
    End Function

#End Region

End Class
