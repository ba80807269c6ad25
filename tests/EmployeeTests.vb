''' <summary>
''' Tests the console program end to end. Each test gets a fresh temporary folder holding a copy of
''' the executable and a comma-separated EMPLOYEE.txt. It runs the program under mono with scripted
''' answers on standard input, then checks the printed text and the bytes of the fixed-length
''' EMPLOYEE.RND file the program writes. Tests that edit records first call Run with one blank
''' answer to build the random file and snapshot its bytes before a second run. Dispose deletes the
''' folder.
''' </summary>
Public Class EmployeeTests
    Implements IDisposable

    Private Const RecordLength As Integer = 61 ' 20 name + 4 dept + 25 title + 8 hire date + 4 rate
    ''' <summary>
    ''' The 20-byte name plus the 4-byte department, so record 2's title starts at byte 61 + 24 =
    ''' 85.
    ''' </summary>
    Private Const TitleOffset As Integer = 24
    Private ReadOnly mstrFolder As String = Directory.CreateTempSubdirectory("employee").FullName
    Private ReadOnly mstrRndFile As String = Path.Combine(mstrFolder, "EMPLOYEE.RND")

    Public Sub New()
        ' The program runs with this folder as its working directory, so it reads EMPLOYEE.txt and
        ' writes EMPLOYEE.RND here.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "ConsoleApplication1.exe"), Path.Combine(mstrFolder, "ConsoleApplication1.exe"))
        WriteEmployees("""Smith, John"",10,""Clerk"",1/15/2020,12.5",
                       """Jones, Mary"",20,""Manager"",3/2/2018,30.25",
                       """Brown, Ann"",300,""Analyst"",11/30/2019,22")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mstrFolder, True)
    End Sub

    Private Sub WriteEmployees(ParamArray astrLines As String())
        File.WriteAllLines(Path.Combine(mstrFolder, "EMPLOYEE.txt"), astrLines)
    End Sub

    ''' <summary>Runs the program as its users do, answering its prompts one line each.</summary>
    Private Function Run(ParamArray astrAnswers As String()) As String
        Dim psi As New ProcessStartInfo("mono", "ConsoleApplication1.exe") With {
            .WorkingDirectory = mstrFolder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets mono match file names regardless of case, and LANG=C pins the locale
        ' behind the date and decimal formats the assertions expect.
        psi.Environment("MONO_IOMAP") = "all"
        psi.Environment("LANG") = "C"
        Using p As Process = Process.Start(psi)
            For Each strAnswer In astrAnswers
                p.StandardInput.WriteLine(strAnswer)
            Next
            ' Closing input ends the answer stream, and reading all output before WaitForExit
            ' keeps a full output pipe from stalling both processes.
            p.StandardInput.Close()
            Dim strOutput As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return strOutput
        End Using
    End Function

    Private Function Occurrences(strText As String, strPart As String) As Integer
        ' Counts matches by the length they remove: two "ab" in "xabab" shorten it by 4, and 4 \ 2
        ' = 2.
        Return (strText.Length - strText.Replace(strPart, "").Length) \ strPart.Length
    End Function

    <Fact>
    Public Sub LoadsEmployeesAndListsThemAsATable()
        Dim strOutput As String = Run("")
        Assert.Contains("3 employee records were written to the random file.", strOutput)
        Assert.Contains("Smith, John            10 Clerk                     01/15/2020   12.50", strOutput)
        Assert.Contains("Jones, Mary            20 Manager                   03/02/2018   30.25", strOutput)
        Assert.Contains("Brown, Ann            300 Analyst                   11/30/2019   22.00", strOutput)
        Assert.Equal(3 * RecordLength, File.ReadAllBytes(mstrRndFile).Length)
    End Sub

    <Fact>
    Public Sub ChangesOnlyTheChosenJobTitleInPlaceCutTo25()
        Run("")
        Dim abytBefore As Byte() = File.ReadAllBytes(mstrRndFile)
        Dim strOutput As String = Run("2", "Senior Director Of Operations Planning")
        Assert.Contains("The employee in record # 2 is Jones, Mary.", strOutput)
        Dim abytAfter As Byte() = File.ReadAllBytes(mstrRndFile)
        ' The 38-character answer must be cut to its first 25 characters, with every byte outside
        ' that span left as it was.
        Dim intTitleStart As Integer = RecordLength + TitleOffset
        Assert.Equal("Senior Director Of Operat", Encoding.ASCII.GetString(abytAfter, intTitleStart, 25))
        Assert.Equal(abytBefore.Take(intTitleStart), abytAfter.Take(intTitleStart))
        Assert.Equal(abytBefore.Skip(intTitleStart + 25), abytAfter.Skip(intTitleStart + 25))
    End Sub

    <Fact>
    Public Sub RefusesBadRecordNumbersAndQuitsOnABlankLine()
        Run("")
        Dim abytBefore As Byte() = File.ReadAllBytes(mstrRndFile)
        ' Both out-of-range numbers and the non-numeric answer are rejected, and the prompt
        ' appears once per answer, including the blank line that quits.
        Dim strOutput As String = Run("0", "4", "abc", "")
        Assert.Equal(3, Occurrences(strOutput, "Invalid Record Number."))
        Assert.Equal(4, Occurrences(strOutput, "Enter a record number between 1 and 3: "))
        Assert.DoesNotContain("The employee in record", strOutput)
        Assert.Equal(abytBefore, File.ReadAllBytes(mstrRndFile))
    End Sub

    <Fact>
    Public Sub BlankTitleLeavesTheRecordAsItWas()
        Run("")
        Dim abytBefore As Byte() = File.ReadAllBytes(mstrRndFile)
        Assert.Contains("Record was not updated.", Run("1", ""))
        Assert.Equal(abytBefore, File.ReadAllBytes(mstrRndFile))
    End Sub

    <Fact>
    Public Sub SecondRunFromAShorterFileDropsTheOldRecords()
        Run("")
        WriteEmployees("""Lee, Sam"",5,""Driver"",6/1/2021,18")
        ' The random file is rebuilt rather than appended to, so one input line leaves exactly one
        ' 61-byte record.
        Assert.Contains("1 employee records were written to the random file.", Run(""))
        Assert.Equal(RecordLength, File.ReadAllBytes(mstrRndFile).Length)
    End Sub
End Class
