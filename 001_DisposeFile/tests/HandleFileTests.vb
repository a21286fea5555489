Imports System.IO
Imports Dispose_File
Imports Xunit

Public Class HandleFileTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own uniquely
    ''' named temp folder and its own Handle_File.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "HandleFileTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Files As New Handle_File

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test and deletes the folder recursively, taking every file the test
        ' created with it.
        Directory.Delete(Folder, True)
    End Sub

    ' The day's password, by the library's own formula.
    Private Shared Function Password() As String
        Return (Date.Now.Year * 913) + Date.Now.Month * Date.Now.Day * 913
    End Function

    Private Function FilePath(Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    <Fact>
    Public Sub BytesAreSavedAppendedAndReadBack()
        Dim Target As String = FilePath("data.bin")
        ' Only the first three bytes are saved, so 99 is left out; the next call appends 4 and 5,
        ' which gives the five bytes read back below.
        Assert.True(Files.SaveFileByte(Password(), Target, New Byte() {1, 2, 3, 99}, 3))
        Files.SaveDataByte(Password(), Target, New Byte() {4, 5}, 2)
        ' An index of 15 gives 16 slots, which is room for every read here; Length reports how
        ' many of them hold file data.
        Dim Buffer(15) As Byte
        Dim Length As Integer
        Files.ReadFileByte(Password(), Target, Buffer, Length)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, Buffer.Take(Length).ToArray())

        ' Saving a whole file again replaces the old content instead of appending, so only one
        ' byte is left.
        Assert.True(Files.SaveFileByte(Password(), Target, New Byte() {7}, 1))
        Files.ReadFileByte(Password(), Target, Buffer, Length)
        Assert.Equal(1, Length)
        Assert.Equal(7, Buffer(0))
    End Sub

    <Fact>
    Public Sub ReadingAMissingFileCreatesItEmpty()
        Dim Target As String = FilePath("missing.bin")
        Dim Buffer(3) As Byte
        ' Starting at -1 shows that the read really set Length to zero rather than leaving it
        ' untouched.
        Dim Length As Integer = -1
        Files.ReadFileByte(Password(), Target, Buffer, Length)
        Assert.True(File.Exists(Target))
        Assert.Equal(0, Length)
    End Sub

    <Fact>
    Public Sub EncodedLinesAreLoadedDecoded()
        Dim Target As String = FilePath("lines.txt")
        ' The count is capped at the array's length.
        Files.SaveDataAllLine(Password(), Target, New String() {"alpha", "Bravo 2"}, 5, True)
        ' An empty value is encoded too, and it must come back as an empty entry rather than
        ' ending the load.
        Files.SaveDataLine(Password(), Target, "", True)
        Files.SaveDataLine(Password(), Target, "charlie", True)
        Dim Stored As String = File.ReadAllText(Target)
        ' Encoded lines must not appear as plain text in the stored file.
        Assert.DoesNotContain("alpha", Stored)
        Assert.DoesNotContain("charlie", Stored)

        Dim Lines(9) As String
        Dim Count As Integer
        Files.LoadDataAllLine(Password(), Target, Lines, Count, True)
        Assert.Equal(New String() {"alpha", "Bravo 2", "", "charlie"}, Lines.Take(Count).ToArray())
    End Sub

    <Fact>
    Public Sub PlainLinesAreAllLoadedPastAnEmptyOneAndBeyondTheArray()
        Dim Target As String = FilePath("plain.txt")
        Files.SaveDataAllLine(Password(), Target, New String() {"one", "two", "", "after"}, 4, False)
        ' Removing carriage returns lets the check pass with either CRLF or LF line endings.
        Assert.Equal("one" & vbLf & "two" & vbLf & vbLf & "after" & vbLf, File.ReadAllText(Target).Replace(vbCr, ""))
        ' The array has only two slots, yet four entries are expected, so the load must hand back
        ' a larger array through this argument.
        Dim Lines(1) As String
        Dim Count As Integer
        Files.LoadDataAllLine(Password(), Target, Lines, Count, False)
        Assert.Equal(New String() {"one", "two", "", "after"}, Lines.Take(Count).ToArray())
    End Sub

    <Fact>
    Public Sub KeyedLookupGivesTheDecodedLineAfterTheKey()
        Dim Target As String = FilePath("keys.txt")
        Files.SaveDataLine(Password(), Target, "Name", False)
        Files.SaveDataLine(Password(), Target, "Alice", True)
        Files.SaveDataLine(Password(), Target, "Note", False)
        Files.SaveDataLine(Password(), Target, "", True)
        Files.SaveDataLine(Password(), Target, "City", False)
        Files.SaveDataLine(Password(), Target, "Paris", True)

        Dim Value As String = Nothing
        ' The value is the encoded line that follows the plain key line.
        Files.LoadDataLineWithCondition(Password(), Target, Value, "City", True)
        Assert.Equal("Paris", Value)
        ' A key whose value line is empty yields an empty string, not Nothing.
        Files.LoadDataLineWithCondition(Password(), Target, Value, "Note", True)
        Assert.Equal("", Value)

        ' When the key is missing, the argument is left as it was.
        Value = "unchanged"
        Files.LoadDataLineWithCondition(Password(), Target, Value, "Age", True)
        Assert.Equal("unchanged", Value)
    End Sub

    <Fact>
    Public Sub InstallThenUninstallThroughMsiexec()
        ' Putting the stubs folder first on PATH makes any program started by name resolve there
        ' before the system copies.
        Dim Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs"))
        Environment.SetEnvironmentVariable("PATH", Stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim Code As String = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        Dim Program As String = FilePath("Product/App.exe")
        Dim Setup As String = FilePath("setup.msi")
        ' The setup file holds the product code and then the program path, one per line.
        File.WriteAllText(Setup, Code & vbLf & Program & vbLf)

        Assert.True(Files.InstallFile(Password(), Program, Setup))
        Assert.True(File.Exists(Program))
        Assert.True(Files.UnitallFile(Password(), Program, Code))
        Assert.False(File.Exists(Program))
        ' Nothing to do: the program is already gone.
        Assert.True(Files.UnitallFile(Password(), Program, Code))
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        ' VB's + turns the string into a number, adds one and converts it back, so the result is a
        ' numeric password that is off by one.
        Dim Wrong As String = Password() + 1
        Dim Target As String = FilePath("refused.bin")
        Assert.False(Files.SaveFileByte(Wrong, Target, New Byte() {1}, 1))
        Files.SaveDataByte(Wrong, Target, New Byte() {1}, 1)
        Files.SaveDataLine(Wrong, Target, "line", False)
        ' None of the three refused writes may create the file.
        Assert.False(File.Exists(Target))
        Assert.False(Files.InstallFile(Wrong, FilePath("App.exe"), FilePath("setup.msi")))
    End Sub
End Class
