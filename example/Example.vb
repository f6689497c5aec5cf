' Does the precalculation service's part: one request on Excel slot 1.
' Arguments: workbook result type addin(old|new) variant printer [NAME=VALUE ...] [var:NAME=VALUE ...]
Module Example

    Sub Main(ByVal iArgs() As String)
        ' The first six arguments are positional and any later ones are optional pairs, so fewer
        ' than six prints the usage and exits with code 2.
        If iArgs.Length < 6 Then
            Console.WriteLine("Arguments: workbook result type(E|P|S|X) addin(old|new) variant printer [NAME=VALUE ...] [var:NAME=VALUE ...]")
            Environment.Exit(2)
        End If
        Trace.Listeners.Add(New ConsoleTraceListener())
        Dim lProperties As DataTable = NewTable()
        Dim lVariables As DataTable = NewTable()
        For Each lArg As String In iArgs.Skip(6)
            Dim lPair() As String = lArg.Split("="c)
            ' For example, var:A=1 adds the row A, 1 to lVariables, and B=2 adds the row B, 2 to
            ' lProperties.
            If lPair(0).StartsWith("var:") Then
                lVariables.Rows.Add(lPair(0).Substring(4), lPair(1))
            Else
                lProperties.Rows.Add(lPair(0), lPair(1))
            End If
        Next

        Dim lStubs As String = Path.GetFullPath("stubs") & "/"
        Dim lPrec As New BexExcelPrecDll(1)
        AddHandler lPrec.TraceStep, Sub(iNo, iClass, iMessage, iParams) Console.WriteLine("TraceStep " & iNo & " " & iClass & ": " & iMessage & " " & String.Join(", ", iParams))
        lPrec.InitConnection("000", Environment.UserName, "sapgw00", "localhost", "1", lStubs, If(iArgs(3) = "new", "X", ""))
        Dim lFile As String = lPrec.FileName()
        ' Calculate works on this copy under the name slot 1 gives.
        File.Copy(iArgs(0), lFile)
        ' Type X runs no calculation: it only aborts, which ends Excel, and then deletes the copy.
        If iArgs(2) = "X" Then
            lPrec.Abort_calculation()
            lPrec.DeleteFile()
            Return
        End If
        Console.WriteLine("Calculate: " & lPrec.Calculate(lFile, iArgs(2), 0, lStubs, lProperties, NewTable(), iArgs(4), iArgs(5), lVariables))
        ' For type S the PostScript file sits beside the copy, its xls ending replaced by ps. It
        ' must be copied out before GetBytes, which also removes it.
        If iArgs(2) = "S" Then File.Copy(Left(lFile, Len(lFile) - 3) & "ps", Path.ChangeExtension(iArgs(1), "ps"), True)
        File.WriteAllBytes(iArgs(1), lPrec.GetBytes)
    End Sub

    Private Function NewTable() As DataTable
        Dim lTable As New DataTable
        lTable.Columns.Add("NAME")
        lTable.Columns.Add("VALUE")
        Return lTable
    End Function

End Module
