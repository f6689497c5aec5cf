' Drives a COM-automated Excel instance that precalculates a BEx workbook into a temp file.
' Callers run InitConnection to start Excel, open one of two add-ins and record the Excel process
' id, then FileName or FileNameMHT to fix the temp path. Calculate then runs StartCalc, which
' opens the workbook, refreshes it through an add-in macro, runs command objects before and after
' quitting Excel, and marks the run finished. GetBytes returns the file's contents, deletes the
' file and kills the Excel process. Errors are traced and collected in pFailed instead of being
' thrown, and the Excel object lives in ExcelApp1 or ExcelApp2, chosen by instance number.
Imports System.IO
Imports System.Threading
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Data
Public Class BexExcelPrecDll

#Region "Variables"
    Private pCalcThread As Threading.Thread
    ''' <summary>
    ''' Temp directory with a trailing backslash, set by FileName or FileNameMHT; every file path
    ''' here is pPath followed by pFilename.
    ''' </summary>
    Private pPath As String
    ''' <summary>
    ''' Set at the end of StartCalc and again by Calculate, whether or not a step failed; IsFinished
    ''' reports it.
    ''' </summary>
    Private pFinished As Boolean
    Private pWb() As Byte
    Private pRfcHandle As Long
    ''' <summary>
    ''' "S" makes StartCalc print to a .ps file beside the workbook; DeleteFile also removes the
    ''' .pdf for "P" and the .ps for "S"; "E" needs no side file.
    ''' </summary>
    Private pRequestedType As String
    ''' <summary>
    ''' Holds the add-in folder set by InitConnection; Calculate later overwrites it with iStartdir.
    ''' </summary>
    Private pCurrentDirectory As String
    Private pHandle As Long
    ''' <summary>
    ''' Excel process id returned by the add-in's GetPid macro; KillProc ends this process.
    ''' </summary>
    Private pPid As Long
    ''' <summary>
    ''' Stored as a string but compared with the numbers 1 and 2 to pick the Excel slot; any other
    ''' value leaves ExcelApp returning Nothing.
    ''' </summary>
    Private pInstanceNr As String
    Private pBytes() As Byte
    ''' <summary>
    ''' File name without directory; its last three characters are the extension that is swapped for
    ''' "ps" or "pdf".
    ''' </summary>
    Friend pFilename As String
    ''' <summary>
    ''' Set by any failed step; Calculate clears it before a run and returns its negation.
    ''' </summary>
    Private pFailed As Boolean
    ''' <summary>
    ''' Raised by KillProc with number 608, class "E" and the process id as parameter when the
    ''' process cannot be ended.
    ''' </summary>
    Public Event TraceStep(ByVal MSGno As Integer, ByVal msgclass As String, ByVal Message As String, ByVal Params() As String)
    ''' <summary>
    ''' True selects the sapbexp.xla macros and False the BExAnalyzer.xla macros; InitConnection
    ''' sets it from iNewVersion.
    ''' </summary>
    Dim pOldWorkbook As Boolean = False
#End Region


#Region "Functions"
    Public Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hwnd As Long, ByRef lpdwProcessId As Long) As Long
#End Region

#Region "Methods"
    ''' <summary>
    ''' Each step catches and traces its own error and sets pFailed, then the next step still runs,
    ''' so the fixed order is: connection check, open, refresh, commands before byte collection,
    ''' optional print, save and quit, clearing the Excel slot, commands after byte collection.
    ''' </summary>
    Private Sub StartCalc(ByVal iPrinter As String, ByVal iVariant As String, ByVal iWBProperties As DataTable, ByVal iServerProperties As DataTable, Optional ByVal iVarTable As DataTable = Nothing)
        Dim lConnected As Boolean
        Dim BexPrecCommands As SortedList

        ' Fixes the thread culture so values formatted on this thread do not depend on the
        ' machine's regional settings.
        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("en-US")

        Trace.WriteLine("StartCalc : 01")
        Trace.Flush() 'rfe 712068/2008

        Dim lCmd As IBexPrecCommand
        Dim lKey As Object

        If pOldWorkbook Then

            Trace.WriteLine("calling macro sapbexp.xla!SAPBEXConnected")
            Trace.Flush()

            'call connected macro in SAP BEX add in
            Try
                ' lConnected is only traced below; a False value does not stop the run.
                ExcelApp.Run("sapbexp.xla!SAPBEXConnected", lConnected)
            Catch IsSappening As Exception
                Trace.WriteLine("Error during call of the macro BExPrecInstConst.cMacroConnected")
                Trace.WriteLine(IsSappening.Message)
                Trace.Flush()
            End Try

            Trace.WriteLine("after calling macro sapbexp.xla!SAPBEXConnected")
            Trace.Flush()

        Else

            Trace.WriteLine("calling macro BExAnalyzer.xla!isConnected")
            Trace.Flush()

            'call connected macro in SAP BEX add in
            Try
                ExcelApp.Run("BExAnalyzer.xla!isConnected", lConnected)
            Catch lIsSappening As Runtime.InteropServices.COMException
                Trace.WriteLine("Error during call of the macro BExPrecInstConst.cMacroConnected")
                Trace.WriteLine(lIsSappening.Message)
                Trace.Flush()
            End Try

            Trace.WriteLine("after calling macro BExAnalyzer.xla!isConnected")
            Trace.Flush()

        End If

        Trace.WriteLine("BExExcepPrecDll.StartCalc: Connection passed --- " & lConnected)
        Trace.Flush()

        Dim lLdsFilename As String
        ' pPath ends with a backslash, so this gives a full path such as TEMP\SAPBEXPREC4568.xls.
        lLdsFilename = pPath & pFilename

        'open workbook
        Try
            Trace.WriteLine("BExExcelPrecDll.StartCalc: Open Workbook " & lLdsFilename & " at " & Date.Now)
            Trace.Flush()
            ' A failed open is traced and makes Calculate return False; the steps below still run.
            ExcelApp.Workbooks.Open(FileName:=lLdsFilename)
        Catch IsSappening As Exception
            Trace.WriteLine("Error during opening of workbook " & lLdsFilename)
            Trace.WriteLine(IsSappening.Message)
            Trace.Flush()
            pFailed = True
        End Try

        Trace.WriteLine("BExExcelPrecDll.StartCalc: Open Workbook " & lLdsFilename & " succeded  at " & Date.Now)
        Trace.Flush()


        Try
            ' The old add-in needs the variables written into the workbook and then a refresh with
            ' the variant; the new add-in takes the variable table and file name in a single macro
            ' call.
            If pOldWorkbook Then

                'prepare variables
                PrepareVariables(iVarTable)

                Trace.WriteLine("BExExcelPrecDll.StartCalc: preparevariables succeded  at " & Date.Now)
                Trace.Flush()

                'call refresh macro in SAP BEX add in
                Try
                    ExcelApp.Run("sapbexp.xla!SAPBEXrefresh", True, Nothing, True, iVariant)
                Catch IsSappening1 As Exception
                    Trace.WriteLine("Error during call of macro cMacroRefresh  at " & Date.Now)
                    Trace.WriteLine(IsSappening1.Message)
                    Trace.Flush()
                    pFailed = True
                End Try

                Trace.WriteLine("BExExcelPrecDll.StartCalc: calling macrorefresh succeeded")
                Trace.Flush()

            Else

                'call refresh macro in SAP BEX add in
                Try
                    ExcelApp.Run("BExAnalyzer.xla!MenuRefreshPrecalc", iVarTable, lLdsFilename)
                Catch IsSappening1 As Exception
                    Trace.WriteLine("Error during call of macro cMacroNewRefresh")
                    Trace.WriteLine(IsSappening1.Message)
                    Trace.Flush()
                    pFailed = True
                End Try

            End If
        Catch exXL As Exception
            ' After this cleanup execution still continues: the commands and the close below then
            ' run against a quit Excel, and their errors are traced.
            Trace.WriteLine("BExExcelPrecDll.StartCalc - Exception occurred - caught it now - " & exXL.StackTrace)
            Trace.Flush()
            pFailed = True
            Try
                ExcelApp.Quit()
            Catch IsSappening As Exception
                Trace.WriteLine("Error during quitting excel")
                Trace.WriteLine(IsSappening.Message)
                Trace.Flush()
            End Try
            KillProc()
            Trace.WriteLine("Kill proc ")
            Trace.Flush()
        End Try

        'excute Synchronous Commands
        Try
            ' Commands are built from the workbook properties and kept in a SortedList, so they
            ' run in key order; the BeforeByteCollection ones run while the workbook is still open
            ' in Excel.
            BexPrecCommands = BExPrecCommandProcessor.GetCommands(iWBProperties, Me)
            For Each lKey In BexPrecCommands.Keys
                lCmd = BexPrecCommands(lKey)
                If lCmd.GetRunMode = IBexPrecCommand.RunMode.BeforeByteCollection Then
                    lCmd.Run()
                End If
            Next
        Catch IsSappening2 As Exception
            Trace.WriteLine("Error during executing Commands")
            Trace.WriteLine(IsSappening2.Message)
            Trace.Flush()
            pFailed = True
        End Try

        'For printing
        Select Case pRequestedType
            Case "E"
            Case "P"
            Case "S"
                ExcelApp.ActiveWorkbook.PrintOut(, , , , iPrinter, True, False, pPath & Microsoft.VisualBasic.Left(pFilename, Microsoft.VisualBasic.Len(pFilename) - 3) & "ps")
        End Select

        Trace.WriteLine("BExExcelPrecDll.StartCalc - Closing of workbook")
        Trace.Flush()
        Try
            ' Saving the active workbook leaves the refreshed result at pPath and pFilename for
            ' GetBytes; the remaining workbooks, including the add-in, are then closed and Excel
            ' quits.
            ExcelApp.Workbooks(ExcelApp.ActiveWorkbook.Name).Close(SaveChanges:=True)
            ExcelApp.Workbooks.Close()
            ExcelApp.Quit()
        Catch IsSappening As Exception
            Trace.WriteLine("Error during quitting excel")
            Trace.WriteLine(IsSappening.Message)
            Trace.Flush()
            pFailed = True
        End Try
        Trace.WriteLine("BExExcelPrecDll.StartCalc - Closing of workbook - done and Quiting excel done")
        Trace.Flush()

        ' Clearing the slot makes ExcelApp return Nothing from here on, so the later commands and
        ' Abort_calculation cannot reach this Excel instance.
        Select Case pInstanceNr
            Case 1
                ExcelApp1 = Nothing
            Case 2
                ExcelApp2 = Nothing
        End Select

        'execute Asynchronous commands

        Try
            ' If GetCommands failed above, BexPrecCommands is Nothing and this loop throws; the
            ' catch below traces it and sets pFailed.
            For Each lCmd In BexPrecCommands.Values
                If lCmd.GetRunMode = IBexPrecCommand.RunMode.AfterByteCollection Then
                    lCmd.Run()
                End If
            Next
        Catch IsSappening2 As Exception
            Trace.WriteLine("Error during executing the commands AfterByteCollection")
            Trace.WriteLine(IsSappening2.Message)
            Trace.Flush()
            pFailed = True
        End Try

        pFinished = True

        Trace.WriteLine("BExExcelPrecDll.StartCalc -exitiing Startcalc")
        Trace.Flush()

    End Sub 'StartCalc

#End Region


#Region "States"

    ''' <summary>
    ''' Reads the whole file into an array, waits two seconds, deletes the workbook and its side
    ''' file and ends the Excel process. A 0-byte file gives lLength 0 and ReDim lWb(-1), an empty
    ''' array. If the open or read throws, the delete and kill are skipped and Nothing is returned;
    ''' because the file is deleted, a second call fails the same way.
    ''' </summary>
    Public ReadOnly Property GetBytes() As Byte()
        Get
            Dim lLength As Long
            Dim lReadATM As FileStream
            Dim lWb() As Byte

            Try

                Trace.WriteLine("Reading the bytes of the file - " & pPath & pFilename & " at " & Date.Now)
                Trace.Flush()
                lReadATM = File.OpenRead(pPath & pFilename)
                lLength = lReadATM.Length
                ReDim lWb(lLength - 1)
                lReadATM.Read(lWb, 0, lLength)
                lReadATM.Close()

                Thread.Sleep(2000)

                Trace.WriteLine("Deleting the  file - " & pPath & pFilename & " at " & Date.Now)
                Trace.Flush()
                DeleteFile()

                Trace.WriteLine("Kill the procedure -  at " & Date.Now)
                Trace.Flush()
                KillProc()

            Catch ex As Exception
                Trace.WriteLine("Error when getting bytes from file - " & pPath & pFilename)
                Trace.WriteLine(ex.Message)
                Trace.Flush()
            End Try

            Trace.WriteLine("returning the contents of the file  at " & Date.Now)
            Trace.Flush()


            Return lWb
        End Get
    End Property 'GetBytes

    ''' <summary>
    ''' Calculate runs synchronously, so this is True as soon as Calculate has returned, even after
    ''' a failed run.
    ''' </summary>
    Public Function IsFinished() As Boolean

        'If we are finished copying the workbook
        Return pFinished

    End Function 'IsFinished

    ''' <summary>
    ''' Runs the whole calculation synchronously on the calling thread. InitConnection and FileName
    ''' or FileNameMHT must have run first. Returns False when a step failed; the error is traced.
    ''' </summary>
    Public Function Calculate(ByVal iFilename As String, ByVal iRequestedType As String, ByVal iRfcHandle As Long, ByVal iStartdir As String, ByVal iWBProperties As DataTable, ByVal iServerProperties As DataTable, Optional ByVal iVariant As String = "", Optional ByVal iPrinter As String = "", Optional ByVal iVarTable As DataTable = Nothing) As Boolean

        pRfcHandle = iRfcHandle
        pRequestedType = iRequestedType

        pCurrentDirectory = iStartdir
        ' Cleared so a failure from a previous run on this object does not carry into this result.
        pFailed = False

        StartCalc(iPrinter, iVariant, iWBProperties, iServerProperties, iVarTable)

        Trace.WriteLine("I am exitting Calculate")
        Trace.Flush()

        ' Means the run is over, not that it succeeded; the return value carries success.
        pFinished = True
        Return Not pFailed

    End Function 'Calculate

    ''' <summary>
    ''' Draws a number from 1 to 10000 until no file of that name exists in TEMP. With Rnd giving
    ''' 0.4567, Int(4567 + 1) is 4568, so the name is SAPBEXPREC4568.xls. Sets pPath and pFilename,
    ''' which Calculate, GetBytes and DeleteFile rely on, so it must run before them.
    ''' </summary>
    Public Function FileName() As String

        Dim longInt As Integer

        Do
            ' Initialize the random-number generator.
            Randomize()
            ' Generate random value between 1 and 10000.
            longInt = CInt(Int((10000 * Rnd()) + 1))
            pFilename = "SAPBEXPREC" & longInt & ".xls"
            pPath = System.Environment.GetEnvironmentVariable("TEMP") & "\"
        Loop Until Not System.IO.File.Exists(pPath & pFilename)

        Return pPath & pFilename

    End Function 'FileName

    ''' <summary>
    ''' Same search as FileName but with a .zip extension; the chosen pPath and pFilename replace
    ''' any set earlier.
    ''' </summary>
    Public Function FileNameMHT() As String

        Dim longInt As Integer

        Do
            ' Initialize the random-number generator.
            Randomize()
            ' Generate random value between 1 and 10000.
            longInt = CInt(Int((10000 * Rnd()) + 1))
            pFilename = "SAPBEXPREC" & longInt & ".zip"
            pPath = System.Environment.GetEnvironmentVariable("TEMP") & "\"

        Loop Until Not System.IO.File.Exists(pPath & pFilename)


        Return pPath & pFilename

    End Function 'FileNameMHT

    ''' <summary>
    ''' Ends the Excel process recorded by InitConnection. Returns False, traces the error and
    ''' raises TraceStep when the process cannot be found or ended, for example because it has
    ''' already exited after Quit.
    ''' </summary>
    Public Function KillProc() As Boolean
        Dim lProc As New Process()
        Try
            lProc = Process.GetProcessById(CInt(pPid))
            lProc.Kill()
            Return True
        Catch iExcep As Exception
            Trace.WriteLine("Killing process exception ")
            Trace.WriteLine(iExcep.Message)
            Trace.Flush()
            RaiseEvent TraceStep(608, "E", "Could not Kill Process: " & iExcep.Message, New String() {"PID: " & pPid})
            Return False
        End Try
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the Excel object from slot 1 or 2; for any other instance number no Case matches and
    ''' the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ExcelApp() As Object
        Get
            Select Case pInstanceNr
                Case 1
                    Return ExcelApp1
                Case 2
                    Return ExcelApp2
            End Select
        End Get
    End Property
    Public ReadOnly Property Instancenr() As Integer
        Get
            Return CInt(pInstanceNr)
        End Get
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' A missing SHOWEXCEL registry value, or one that cannot convert to Boolean, keeps Excel
    ''' hidden. iNewVersion "X" selects BExAnalyzer.xla; any other value selects sapbexp.xla. The
    ''' add-in is opened from iStartuppath plus its file name, so the path needs a trailing
    ''' separator. Returns True once the add-in is open and its server launch macro has run; the
    ''' macro's return code is not checked.
    ''' </summary>
    Public Function InitConnection(ByVal iSysno As String, ByVal iUser As String, ByVal iGWService As String, ByVal IGWHost As String, ByVal iSessionid As String, ByVal iStartuppath As String, ByVal iNewVersion As String) As Boolean

        Dim lShowExcel As Boolean

        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("en-US")

        'get the ExcelApp object launched in memory
        Dim ExcelApp As Object = CreateObject("Excel.Application")
        pCurrentDirectory = iStartuppath
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\SAP\BEx")
        If Not key Is Nothing Then
            Try
                lShowExcel = CBool(key.GetValue("SHOWEXCEL", False))
            Catch exc As InvalidCastException
                lShowExcel = False
            End Try
        Else
            lShowExcel = False
        End If

        If iNewVersion = "X" Then
            pOldWorkbook = False
        Else
            pOldWorkbook = True
        End If
        'set visible to false
        ExcelApp.Visible = lShowExcel

        Trace.WriteLine("BexExcelPrecDll:InitConnection - ExcelApp Name" & ExcelApp.Name)


        If pOldWorkbook Then
            'open sapbex addin
            ExcelApp.Workbooks.Open(FileName:=pCurrentDirectory & "sapbexp.xla")
        Else
            ExcelApp.Workbooks.Open(FileName:=pCurrentDirectory & "BExAnalyzer.xla")
        End If

        ' The process id must be captured here, while Excel is running, because KillProc later
        ' needs it to end the process.
        If pOldWorkbook Then
            'Get the ProcessID of the Excel handle
            pPid = ExcelApp.Run("sapbexp.xla!GetPid")

            'connect to the workspaceserver
            Dim iRc As Integer = ExcelApp.Run("sapbexp.xla!SAPBEX0serverLaunch", iSysno, iUser, iGWService, IGWHost, iSessionid)

        Else

            'Get the ProcessID of the Excel handle
            pPid = ExcelApp.Run("BExAnalyzer.xla!GetPid")
            Trace.WriteLine("BexExcelPrecDll:InitConnection - Pid " & pPid)
            Trace.Flush()

            'connect to the workspaceserver
            Dim iRc As Integer = ExcelApp.Run("BExAnalyzer.xla!SAPBEX0serverLaunch", iSysno, iUser, iGWService, IGWHost, iSessionid)

            Trace.WriteLine("BexExcelPrecDll:InitConnection -  Connected" & iRc)
            Trace.Flush()

        End If

        ' The Dim above declares a local ExcelApp that shadows the property inside this function,
        ' so the new Excel object becomes visible to the other methods only through this slot
        ' assignment.
        Select Case pInstanceNr
            Case 1
                ExcelApp1 = ExcelApp
            Case 2
                ExcelApp2 = ExcelApp
        End Select

        Return True
    End Function

    ''' <summary>
    ''' The instance number selects which of the two Excel slots this object uses for its whole
    ''' lifetime.
    ''' </summary>
    Public Sub New(ByVal iInstanceNr As Integer)
        pInstanceNr = iInstanceNr
    End Sub

#End Region

#Region "Handlers"

    ''' <summary>
    ''' Deletes the workbook and then the side file that matches the requested type, with its name
    ''' derived as in StartCalc. If deleting the workbook throws, the side file is left and the
    ''' error is only traced.
    ''' </summary>
    Public Sub DeleteFile()
        Try
            File.Delete(pPath & pFilename)

            Select Case pRequestedType
                Case "P"
                    File.Delete(pPath & Microsoft.VisualBasic.Left(pFilename, Microsoft.VisualBasic.Len(pFilename) - 3) & "pdf")
                Case "S"
                    File.Delete(pPath & Microsoft.VisualBasic.Left(pFilename, Microsoft.VisualBasic.Len(pFilename) - 3) & "ps")
            End Select

        Catch excep As Exception
            Trace.WriteLine("Error when deleting file " & pPath & pFilename)
            Trace.WriteLine(excep.Message)
            Trace.Flush()
        End Try
    End Sub 'DeleteFile

    ''' <summary>
    ''' Nothing is caught here; after StartCalc has cleared the Excel slot, ExcelApp is Nothing and
    ''' the first call throws to the caller.
    ''' </summary>
    Sub Abort_calculation()

        ExcelApp.Workbooks.Close()
        ExcelApp.Quit()
        KillProc()

    End Sub 'Abort_calculation

    ''' <summary>
    ''' Copies the variable table into a two-dimensional string array and passes it to the old
    ''' add-in's AddVariables macro, after AddWorksheet has added a sheet. A table with 3 rows and 2
    ''' columns gives lCellArray(2, 1). A table that is Nothing or has no rows does nothing and
    ''' leaves pFailed unchanged.
    ''' </summary>
    Private Sub PrepareVariables(ByVal iDataTable As DataTable)

        Trace.WriteLine("Inside PrepareVariables 01")
        Trace.Flush()

        Dim lCellArray(,) As String
        Dim lFieldNr As Integer
        Dim lRow As DataRow
        Dim lRowNr As Integer
        Dim SheetName As String
        Dim worksheets As Object

        Try
            If Not iDataTable Is Nothing Then
                If iDataTable.Rows.Count > 0 Then
                    Try
                        ' A failure here is only traced, without setting pFailed, and the
                        ' variables are still collected and passed to AddVariables.
                        SheetName = ExcelApp.run("SAPBEXP.xla!AddWorksheet")

                        worksheets = ExcelApp.activeworkbook.worksheets(SheetName)
                    Catch iExc2 As Exception
                        Trace.WriteLine("error occured when adding worksheets inside PrepareVariables" & SheetName)
                        Trace.WriteLine(iExc2.Message)
                        Trace.Flush()
                    End Try

                    lRowNr = 0
                    ReDim lCellArray(iDataTable.Rows.Count - 1, iDataTable.Columns.Count - 1)
                    For Each lRow In iDataTable.Rows
                        For lFieldNr = 0 To iDataTable.Columns.Count - 1
                            ' An empty (DBNull) value is passed as an empty string.
                            lCellArray(lRowNr, lFieldNr) = If(IsDBNull(lRow.Item(lFieldNr)), "", lRow.Item(lFieldNr))
                        Next
                        lRowNr = lRowNr + 1
                    Next

                    Try
                        If lRowNr > 0 Then
                            ExcelApp.run("SAPBEXP.xla!AddVariables", lCellArray)
                        End If
                    Catch iExc2 As Exception
                        Trace.WriteLine("error occured when call of macro AddVariables inside PrepareVariables")
                        Trace.WriteLine(iExc2.Message)
                        Trace.Flush()
                        pFailed = True
                    End Try
                End If
            End If
        Catch iExcep As Exception
            Trace.WriteLine("general error message inside PrepareVariables")
            Trace.WriteLine(iExcep.Message)
            Trace.Flush()
            pFailed = True
        End Try
    End Sub


#End Region


End Class
