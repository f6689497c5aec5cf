Option Explicit On

Friend Class StaticMembers

    ''' <summary>
    ''' These shared Excel applications are chosen by instance number 1 or 2. Any other number skips
    ''' both the macro call and the print.
    ''' </summary>
    Protected Friend Shared ExcelApp1 As Object
    Protected Friend Shared ExcelApp2 As Object

    Protected Friend Shared Sub PrintOut(ByVal iPrinter As String, ByVal iInstance As BexExcelPrecDll)

        Try

            ' This runs the workbook's before-print macro. Any error is swallowed so that printing
            ' still goes ahead.
            Select Case iInstance.Instancenr
                Case 1
                    ExcelApp1.run(iInstance.pFilename & "!SAPBExonBeforePrint")
                Case 2
                    ExcelApp2.run(iInstance.pFilename & "!SAPBExonBeforePrint")
            End Select

        Catch ex As Exception
        End Try

        ' Quotes are removed and then re-added so the printer name reaches the command line as a
        ' single argument.
        Dim lPrinter As String = """" & Replace(iPrinter, """", "") & """"
        Dim lDefault As String = """" & New System.Drawing.Printing.PrinterSettings().PrinterName & """"
        ' This records whether the printer was already installed before a connection is added, so
        ' cleanup can tell whether to remove it.
        Dim lConnected As Boolean = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String).Contains(Replace(iPrinter, """", ""))

        ' Using printui, /in adds a network printer connection, /y makes it the default and /Q
        ' suppresses messages. Each Shell call waits for the command to finish.
        Shell("rundll32 printui.dll,PrintUIEntry /in /n " & lPrinter & " /Q", AppWinStyle.MinimizedFocus, True)
        Shell("rundll32 printui.dll,PrintUIEntry /y /n " & lPrinter & " /Q", AppWinStyle.MinimizedFocus, True)

        Select Case iInstance.Instancenr
            Case 1
                ExcelApp1.ActiveWorkbook.PrintOut()
            Case 2
                ExcelApp2.ActiveWorkbook.PrintOut()
        End Select

        ' This restores the default printer that was read before the switch.
        Shell("rundll32 printui.dll,PrintUIEntry /y /n " & lDefault & " /Q", AppWinStyle.MinimizedFocus, True)
        ' A connection that this method added is removed again. A printer that was already
        ' installed is kept.
        If Not lConnected Then Shell("rundll32 printui.dll,PrintUIEntry /dn /n " & lPrinter & " /Q", AppWinStyle.MinimizedFocus, True)
    End Sub

End Class
