' Stand-in for an Excel workbook, a text file of lines; it is not Excel.
Public Class Workbook

    Private ReadOnly pBooks As Workbooks
    Private ReadOnly pPath As String
    Private ReadOnly pSheets As New List(Of String)
    Friend ReadOnly Lines As List(Of String)

    Public ReadOnly Property Name As String

    Friend Sub New(ByVal iBooks As Workbooks, ByVal iPath As String)
        Lines = New List(Of String)(File.ReadAllLines(iPath))
        pBooks = iBooks
        pPath = iPath
        Name = iPath.Substring(iPath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Boolean = False)
        If SaveChanges Then File.WriteAllLines(pPath, Lines)
        pBooks.Remove(Me)
    End Sub

    Public Sub SaveAs(ByVal FileName As String)
        File.WriteAllLines(FileName, Lines)
    End Sub

    Public Function Worksheets(ByVal Name As String) As String
        If Not pSheets.Contains(Name) Then Throw New COMException("Subscript out of range")
        Return Name
    End Function

    Friend Function AddWorksheet() As String
        pSheets.Add("Sheet" & (pSheets.Count + 1))
        Return pSheets.Last()
    End Function

    ''' <summary>
    ''' Prints to the file PrToFileName when PrintToFile is True, else on ActivePrinter or the default
    ''' printer that the rundll32 stand-in set; a printer's output is added to TEMP/printers/printed.
    ''' </summary>
    Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As String = Nothing, Optional ByVal PrintToFile As Boolean = False, Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As String = Nothing)
        If PrintToFile Then
            File.WriteAllLines(PrToFileName, Lines)
            Return
        End If
        Dim lPrinters As String = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "printers")
        If String.IsNullOrEmpty(ActivePrinter) Then ActivePrinter = File.ReadAllText(Path.Combine(lPrinters, "default")).Trim()
        File.AppendAllLines(Path.Combine(lPrinters, "printed"), {"Printed " & Name & " on " & ActivePrinter}.Concat(Lines))
    End Sub

End Class
