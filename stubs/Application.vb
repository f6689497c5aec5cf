' Stand-in for Excel.Application and the macros of its reporting add-in (sapbexp.xla, BExAnalyzer.xla);
' it is not Excel. A workbook is a text file, one line a row. Each add-in macro works on the active
' workbook from its arguments and adds a line with what it was given.
<ProgId("Excel.Application")>
Public Class Application

    ' Stands for Excel's own process: it runs until it is killed, as Excel's does after Quit.
    Private ReadOnly pProcess As Process = Process.Start("sleep", "3600")
    Private pSystem As String
    Private pUser As String

    Public Property Visible As Boolean
    Public ReadOnly Property Name As String = "Microsoft Excel"
    Public ReadOnly Property Workbooks As New Workbooks

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Workbooks.Active
        End Get
    End Property

    ''' <summary>Runs "Book!Macro"; Book must be an open workbook, in any case.</summary>
    Public Function Run(ByVal Macro As String, ParamArray Args() As Object) As Object
        Dim lParts() As String = Macro.Split("!"c)
        If Workbooks.Find(lParts(0)) Is Nothing Then Throw New COMException("Cannot run the macro '" & Macro & "'.")
        Select Case lParts(1).ToLowerInvariant()
            Case "getpid"
                Return pProcess.Id
            Case "sapbex0serverlaunch"
                pSystem = CStr(Args(0))
                pUser = CStr(Args(1))
                Return 0
            Case "sapbexconnected", "isconnected"
                Return pSystem IsNot Nothing
            Case "sapbexrefresh"
                ActiveWorkbook.Lines.Add("Refreshed on system " & pSystem & " as " & pUser & " with variant " & CStr(Args(3)))
            Case "menurefreshprecalc"
                Dim lRows As New List(Of String)
                If Args(0) IsNot Nothing Then
                    For Each lRow As DataRow In CType(Args(0), DataTable).Rows
                        lRows.Add(String.Join(" ", lRow.ItemArray))
                    Next
                End If
                ActiveWorkbook.Lines.Add("Refreshed on system " & pSystem & " as " & pUser & " with variables " & String.Join(", ", lRows) & " for " & CStr(Args(1)))
            Case "addworksheet"
                Return ActiveWorkbook.AddWorksheet()
            Case "addvariables"
                ActiveWorkbook.Lines.Add("Variables: " & Pairs(CType(Args(0), String(,)), " "))
            Case "createheader"
                ActiveWorkbook.Lines.Add("Header: " & String.Join(" | ", Args))
            Case "createfooter"
                ActiveWorkbook.Lines.Add("Footer: " & String.Join(" | ", Args))
            Case "performolapcommand"
                ActiveWorkbook.Lines.Add("OLAP command on " & CStr(Args(0)) & ": " & Pairs(CType(Args(1), String(,)), "="))
            Case Else
                Throw New COMException("Cannot run the macro '" & Macro & "'.")
        End Select
        Return Nothing
    End Function

    Public Sub Quit()
        Workbooks.Close()
    End Sub

    ' Joins each row of a two-column array as name, separator, value; rows without a name are left out.
    Private Shared Function Pairs(ByVal iCells(,) As String, ByVal iSeparator As String) As String
        Dim lPairs As New List(Of String)
        For lRow As Integer = 0 To iCells.GetUpperBound(0)
            If iCells(lRow, 0) IsNot Nothing Then lPairs.Add(iCells(lRow, 0) & iSeparator & iCells(lRow, 1))
        Next
        Return String.Join(", ", lPairs)
    End Function

End Class
