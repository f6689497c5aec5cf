' The library keeps its Excel slots in Shared fields, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the jobs of the library as the precalculation service joins them, on the Excel and printer
''' stand-ins in stubs/ (TEMP, MONO_IOMAP=all and stubs/ on PATH, as the README's command sets them).
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' The test folder, with a trailing slash, is passed to InitConnection and Calculate as the
    ''' add-in path.
    ''' </summary>
    Private ReadOnly pStart As String = AppDomain.CurrentDomain.BaseDirectory & "/"
    Private pPrec As BexExcelPrecDll
    Private pExcel As Object
    Private pPid As Integer
    Private pFile As String

    ' Ends the test's previous connection, if any; then InitConnection on slot iInstance and a
    ' one-line workbook written to FileName.
    Private Sub Connect(Optional ByVal iNewVersion As String = "", Optional ByVal iInstance As Integer = 1)
        ' Disposing first means a test that calls Connect twice ends the earlier Excel and deletes
        ' its workbook before starting over.
        Dispose()
        pPrec = New BexExcelPrecDll(iInstance)
        pPrec.InitConnection("001", "ALICE", "sapgw01", "localhost", "42", pStart, iNewVersion)
        pExcel = pPrec.ExcelApp
        ' The process id is kept so ExcelEnded can check later that KillProc, Abort_calculation or
        ' GetBytes really ended this Excel. GetPid is run in whichever add-in workbook iNewVersion
        ' chose.
        pPid = pExcel.Run(If(iNewVersion = "X", "BExAnalyzer.xla", "sapbexp.xla") & "!GetPid")
        pFile = pPrec.FileName()
        ' FileName only gives a name and creates no file, so the workbook is written here.
        File.WriteAllLines(pFile, {"Sales 2026"})
    End Sub

    Private Shared Function Table(ParamArray iNamesAndValues() As String) As DataTable
        Dim lTable As New DataTable
        lTable.Columns.Add("NAME")
        lTable.Columns.Add("VALUE")
        ' Arguments are taken two at a time as name and value. Table("A", "1", "B", "2") gives two
        ' rows; an odd count throws IndexOutOfRangeException on the last index.
        For lIndex As Integer = 0 To iNamesAndValues.Length - 1 Step 2
            lTable.Rows.Add(iNamesAndValues(lIndex), iNamesAndValues(lIndex + 1))
        Next
        Return lTable
    End Function

    ' The old add-in's precalculation with variant V1 and two variables, one of them empty; checks
    ' that it succeeds and gives the refreshed workbook's lines.
    Private Function Precalculate(ParamArray iCommandRows() As String) As String()
        Connect()
        ' The second variable has no value, so the expected Variables line in the test of the old
        ' add-in ends in a blank.
        Assert.True(pPrec.Calculate(pFile, "E", 0, pStart, Table(iCommandRows), Table(), "V1", "", Table("0CALMONTH", "202612", "0CALDAY", Nothing)))
        Return File.ReadAllLines(pFile)
    End Function

    Private Function ExcelEnded() As Boolean
        Try
            ' GetProcessById throws ArgumentException when no process has that id, which counts as
            ' ended. Otherwise the process gets up to five seconds to exit.
            Return Process.GetProcessById(pPid).WaitForExit(5000)
        Catch ex As ArgumentException
            Return True
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, and pPrec is still Nothing for a test that never
        ' connected.
        If pPrec Is Nothing Then Return
        pPrec.KillProc()
        pPrec.DeleteFile()
    End Sub

    <Fact>
    Public Sub InitConnection_StartsHiddenExcelWithTheOldAddInAndConnects()
        Connect(iInstance:=2)
        ' The slot number given to the constructor is kept in Instancenr.
        Assert.Equal(2, pPrec.Instancenr)
        Assert.False(pExcel.Visible)
        Assert.True(pExcel.Run("sapbexp.xla!SAPBEXConnected"))
        Assert.False(Process.GetProcessById(pPid).HasExited)
    End Sub

    <Fact>
    Public Sub InitConnection_NewVersionXOpensTheNewAddInOnly()
        Connect("X")
        Assert.True(pExcel.Run("BExAnalyzer.xla!isConnected"))
        Assert.ThrowsAny(Of Exception)(Function() pExcel.Run("sapbexp.xla!SAPBEXConnected"))
    End Sub

    <Fact>
    Public Sub InitConnection_ShowsExcelWhenTheRegistrySaysSHOWEXCEL()
        ' CreateSubKey opens the key or creates it. The Finally removes the value so later tests
        ' still start a hidden Excel.
        Dim lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\SAP\BEx")
        lKey.SetValue("SHOWEXCEL", True)
        Try
            Connect()
            Assert.True(pExcel.Visible)
        Finally
            lKey.DeleteValue("SHOWEXCEL")
        End Try
    End Sub

    <Fact>
    Public Sub FileName_GivesANewTemporaryWorkbookNameOfItsKind()
        Dim lPrec As New BexExcelPrecDll(1)
        ' TEMP and its backslash are escaped so that the path matches literally in the pattern.
        Dim lTemp As String = Text.RegularExpressions.Regex.Escape(Environment.GetEnvironmentVariable("TEMP") & "\")
        Dim lName As String = lPrec.FileName()
        Assert.Matches("^" & lTemp & "SAPBEXPREC\d{1,5}\.xls$", lName)
        Assert.False(File.Exists(lName))
        lName = lPrec.FileNameMHT()
        Assert.Matches("^" & lTemp & "SAPBEXPREC\d{1,5}\.zip$", lName)
        Assert.False(File.Exists(lName))
    End Sub

    <Fact>
    Public Sub Calculate_OldAddInCopiesTheVariablesThenRefreshesWithTheVariant()
        ' The lines come in this order: the original line, the variables copied in, then the
        ' refresh with the variant. After Calculate the job counts as finished and ExcelApp is
        ' released.
        Assert.Equal({"Sales 2026", "Variables: 0CALMONTH 202612, 0CALDAY ", "Refreshed on system 001 as ALICE with variant V1"}, Precalculate())
        Assert.True(pPrec.IsFinished())
        Assert.Null(pPrec.ExcelApp)
    End Sub

    <Fact>
    Public Sub Calculate_NewAddInRefreshesGivenTheVariablesAndTheFileName()
        Connect("X")
        pPrec.Calculate(pFile, "E", 0, pStart, Table(), Table(), "", "", Table("0CALMONTH", "202612"))
        Assert.Equal({"Sales 2026", "Refreshed on system 001 as ALICE with variables 0CALMONTH 202612 for " & pFile}, File.ReadAllLines(pFile))
        Assert.True(pPrec.IsFinished())
        ' Without the add-in the refresh fails, and Calculate says so.
        Connect("X")
        ' Closing every workbook also closes the add-in workbook, so the refresh macro cannot be
        ' found and Calculate returns False with the file unchanged.
        pExcel.Workbooks.Close()
        Assert.False(pPrec.Calculate(pFile, "E", 0, pStart, Table(), Table()))
        Assert.Equal({"Sales 2026"}, File.ReadAllLines(pFile))
    End Sub

    <Fact>
    Public Sub HeaderCommand_PutsItsThreeTextsInTheWorkbook()
        ' The command rows pair SET_HEADER with texts for the left, middle and right parts, all
        ' numbered 1.
        Assert.Contains("Header: L | M | R", Precalculate("CMD_1", "SET_HEADER", "HEADER_LEFT_1", "L", "HEADER_MIDDLE_1", "M", "HEADER_RIGHT_1", "R"))
        ' The new add-in has no CreateHeader of the old one: the failed command fails Calculate.
        Connect("X")
        Assert.False(pPrec.Calculate(pFile, "E", 0, pStart, Table("CMD_1", "SET_HEADER", "HEADER_LEFT_1", "L"), Table()))
    End Sub

    <Fact>
    Public Sub FooterCommand_PutsItsThreeTextsInTheWorkbook()
        Assert.Contains("Footer: L | M | R", Precalculate("CMD_1", "SET_FOOTER", "FOOTER_LEFT_1", "L", "FOOTER_MIDDLE_1", "M", "FOOTER_RIGHT_1", "R"))
        Connect("X")
        Assert.False(pPrec.Calculate(pFile, "E", 0, pStart, Table("CMD_1", "SET_FOOTER", "FOOTER_LEFT_1", "L"), Table()))
    End Sub

    <Fact>
    Public Sub OlapCommand_GetsTheQueryAndItsNameValuePairs()
        ' The command line is the last one. The test expects the _1 suffix dropped from the names,
        ' and OLAPCMD passed on as CMD.
        Dim lLine As String = Precalculate("CMD_1", "CMD", "QUERYNAME_1", "Q1", "OLAPCMD_1", "FILTER", "IOBJNM_1", "0CALMONTH").Last()
        Assert.StartsWith("OLAP command on Q1: ", lLine)
        Assert.Contains("CMD=FILTER", lLine)
        Assert.Contains("IOBJNM=0CALMONTH", lLine)
    End Sub

    <Fact>
    Public Sub PrintCommand_PrintsOnThatPrinterAndRemovesItsConnection()
        Dim lPrinters As String = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "printers")
        ' Earlier output is removed so that printed holds only this test's print job.
        If Directory.Exists(lPrinters) Then Directory.Delete(lPrinters, True)
        Dim lLines() As String = Precalculate("CMD_1", "PRINT", "PRINTER_URL_1", "\\srv\Floor 2")
        Dim lPrinted() As String = File.ReadAllLines(Path.Combine(lPrinters, "printed"))
        Assert.EndsWith(" on \\srv\Floor 2", lPrinted(0))
        ' The first printed line names the printer, and the rest must equal the refreshed
        ' workbook.
        Assert.Equal(lLines, lPrinted.Skip(1))
        ' The printer connection opened for the command has been removed again by the end.
        Assert.Empty(File.ReadAllLines(Path.Combine(lPrinters, "connections")))
        Assert.NotNull(pPrec.GetBytes)
    End Sub

    <Fact>
    Public Sub SaveCommand_SavesACopyOfTheRefreshedWorkbook()
        Dim lCopy As String = Path.Combine(Path.GetTempPath(), "BExPrecSavedCopy.xls")
        Dim lLines() As String = Precalculate("CMD_1", "SAVE", "FILE_NAME_1", lCopy)
        Assert.Equal(lLines, File.ReadAllLines(lCopy))
        File.Delete(lCopy)
        ' A copy into a missing folder cannot be saved, and Calculate says so.
        Connect()
        ' lCopy was just deleted, so the folder in this path does not exist.
        Assert.False(pPrec.Calculate(pFile, "E", 0, pStart, Table("CMD_1", "SAVE", "FILE_NAME_1", Path.Combine(lCopy, "copy.xls")), Table()))
    End Sub

    <Fact>
    Public Sub Commands_RunInNumberOrder()
        ' CMD_2 runs before CMD_10 because commands are ordered by number, not text. Skip(3)
        ' passes the original, variables and refresh lines; the unset middle and right texts stay
        ' empty.
        Assert.Equal({"Header: H |  | ", "Footer: F |  | "}, Precalculate("CMD_10", "SET_FOOTER", "FOOTER_LEFT_10", "F", "CMD_2", "SET_HEADER", "HEADER_LEFT_2", "H").Skip(3))
    End Sub

    <Fact>
    Public Sub PostScript_PrintsToAFileBesideTheWorkbook()
        Connect()
        pPrec.Calculate(pFile, "S", 0, pStart, Table(), Table(), "", "ps printer")
        ' The xls ending is replaced by ps, for example SAPBEXPREC12.xls becomes SAPBEXPREC12.ps.
        Dim lPs As String = Left(pFile, Len(pFile) - 3) & "ps"
        Assert.Equal(File.ReadAllLines(pFile), File.ReadAllLines(lPs))
        Assert.NotNull(pPrec.GetBytes)
        ' GetBytes also deletes the PostScript file.
        Assert.False(File.Exists(lPs))
    End Sub

    <Fact>
    Public Sub GetBytes_GivesTheWorkbookOnceDeletesItAndEndsExcel()
        Precalculate()
        ' Slot 2 naming its own workbook meanwhile leaves slot 1's result alone.
        Dim lOtherFile As String = New BexExcelPrecDll(2).FileName()
        Assert.Equal(File.ReadAllBytes(pFile), pPrec.GetBytes)
        Assert.False(File.Exists(pFile))
        Assert.True(ExcelEnded())
        ' A second call finds no file and gives Nothing.
        Assert.Null(pPrec.GetBytes)
    End Sub

    <Fact>
    Public Sub Abort_ClosesTheWorkbooksAndEndsExcel()
        Connect()
        pPrec.Abort_calculation()
        ' After the abort the old add-in workbook is no longer open, so running its macro throws.
        Assert.ThrowsAny(Of Exception)(Function() pExcel.Run("sapbexp.xla!SAPBEXConnected"))
        Assert.True(ExcelEnded())
    End Sub

    <Fact>
    Public Sub KillProc_EndsExcelAndReportsWhenItCannot()
        Dim lSteps As New List(Of String)
        Connect()
        ' The handler is added after Connect, so it sees only the steps of KillProc. The second
        ' KillProc finds Excel already ended, returns False and raises one step, 608 of class E.
        AddHandler pPrec.TraceStep, Sub(iNo, iClass, iMessage, iParams) lSteps.Add(iNo & iClass)
        Assert.True(pPrec.KillProc())
        Assert.True(ExcelEnded())
        Assert.Empty(lSteps)
        Assert.False(pPrec.KillProc())
        Assert.Equal({"608E"}, lSteps)
    End Sub

    <Fact>
    Public Sub DeleteFile_RemovesTheWorkbookAndItsPdf()
        Connect()
        pPrec.Calculate(pFile, "P", 0, pStart, Table(), Table())
        Dim lPdf As String = Left(pFile, Len(pFile) - 3) & "pdf"
        File.WriteAllText(lPdf, "pdf")
        pPrec.DeleteFile()
        Assert.False(File.Exists(pFile))
        Assert.False(File.Exists(lPdf))
    End Sub

    <Fact>
    Public Sub GetCommands_KeysEachCommandByItsNumberWithOnlyItsOwnRows()
        Connect()
        ' Keys are the command numbers as integers, and each command gets only the rows with its
        ' own number.
        Dim lCommands As SortedList = BExPrecCommandProcessor.GetCommands(Table("CMD_1", "SET_HEADER", "HEADER_LEFT_1", "one", "CMD_11", "SET_HEADER", "HEADER_LEFT_11", "eleven"), pPrec)
        Assert.Equal({1, 11}, lCommands.Keys.Cast(Of Integer)())
        ' Commands act on the active workbook, so the file is opened first and saved with
        ' Close(True).
        pExcel.Workbooks.Open(pFile)
        For Each lCommand As IBexPrecCommand In lCommands.Values
            lCommand.Run()
        Next
        pExcel.ActiveWorkbook.Close(True)
        Assert.Equal({"Sales 2026", "Header: one |  | ", "Header: eleven |  | "}, File.ReadAllLines(pFile))
    End Sub

    <Fact>
    Public Sub TraceStep_IsRaisedWithTheFourValues()
        Dim lEvents As New BExPrecEvents
        Dim lParams() As String = {"PID: 1"}
        Dim lSeen() As Object = Nothing
        AddHandler lEvents.TraceStep, Sub(iNo, iClass, iMessage, iParams) lSeen = {iNo, iClass, iMessage, iParams}
        ' RaiseEventTracestep passes its four arguments unchanged to every TraceStep handler.
        lEvents.RaiseEventTracestep(608, "E", "message", lParams)
        Assert.Equal(New Object() {608, "E", "message", lParams}, lSeen)
    End Sub

End Class
