Option Strict On
Option Explicit On

Public Class BExPrecCommandProcessor


    ''' <summary>
    ''' Returns command objects keyed by their number. Because a SortedList orders its keys, callers
    ''' walking it see the commands in ascending number order, not in table order.
    ''' </summary>
    Public Shared Function GetCommands(ByVal iCommandtable As DataTable, ByVal iInstance As BexExcelPrecDll) As SortedList

        Dim lreturn As New SortedList
        Dim lCommand As IBexPrecCommand
        Dim lNumber As Integer
        Dim lRow As DataRow
        Dim lCmdtype As String
        Dim lOffset As Integer = 1

        ' Column 0 is the NAME and column 1 the value. For the "CMD_n" rows the value is the
        ' command type.
        Dim lDataRowCollection As DataRow() = iCommandtable.Select("NAME LIKE 'CMD_*'")
        For Each lRow In lDataRowCollection
            lCmdtype = CStr(lRow(1))

            '' extract number from command object
            If CStr(lRow(0)).Length = 5 Then      '' <10 => 5 : CMD_1 => 1 
                ' The number is the trailing 1 to 4 digits, so the supported command numbers run
                ' up to 9999.
                lNumber = CInt(CStr(lRow(0)).Substring(CStr(lRow(0)).Length - 1, 1))
            ElseIf CStr(lRow(0)).Length = 6 Then  '' <100 => 6: CMD_10 => 10
                lNumber = CInt(CStr(lRow(0)).Substring(CStr(lRow(0)).Length - 2, 2))
            ElseIf CStr(lRow(0)).Length = 7 Then  '' <1000 => 7: CMD_100 => 100
                lNumber = CInt(CStr(lRow(0)).Substring(CStr(lRow(0)).Length - 3, 3))
            ElseIf CStr(lRow(0)).Length = 8 Then  '' <10000 => 8: CMD_1000 => 1000
                lNumber = CInt(CStr(lRow(0)).Substring(CStr(lRow(0)).Length - 4, 4))
            End If

            '' remove the index number from argument
            If lNumber > 9 And lNumber < 100 Then
                ' lOffset becomes the digit count of lNumber. Create then strips exactly those
                ' digits, e.g. "HEADER_LEFT_12" with lOffset 2 gives "HEADER_LEFT_".
                lOffset = 2     '' strip _10
            ElseIf lNumber > 99 And lNumber < 1000 Then
                lOffset = 3     '' strip _100
            ElseIf lNumber > 999 And lNumber < 10000 Then
                lOffset = 4     '' strip _1000
            ElseIf lNumber < 10 Then
                lOffset = 1     '' strip _1
            End If

            ' Command types are compared as literal strings. An unknown type skips to the next row
            ' without adding anything to the list.
            Select Case lCmdtype
                Case "SET_HEADER"
                    lCommand = New BExPrecCommandCreateHeader()
                    ' The filter '*_12' collects every row whose name ends in "_12", including the
                    ' "CMD_12" row itself. A name ending in "_112" does not match, because an
                    ' underscore must come directly before the digits.
                    lCommand.Create(iCommandtable.Select("NAME LIKE '*_" & CStr(lNumber) & "'"), lOffset, iInstance, IBexPrecCommand.RunMode.BeforeByteCollection)
                Case "SET_FOOTER"
                    lCommand = New BExPrecCommandCreateFooter()
                    lCommand.Create(iCommandtable.Select("NAME LIKE '*_" & CStr(lNumber) & "'"), lOffset, iInstance, IBexPrecCommand.RunMode.BeforeByteCollection)
                Case "CMD"
                    lCommand = New BExPrecCommandOLAP()
                    lCommand.Create(iCommandtable.Select("NAME LIKE '*_" & CStr(lNumber) & "'"), lOffset, iInstance, IBexPrecCommand.RunMode.BeforeByteCollection)
                Case "PRINT"
                    lCommand = New BExPrecCommandPrint()
                    lCommand.Create(iCommandtable.Select("NAME LIKE '*_" & CStr(lNumber) & "'"), lOffset, iInstance, IBexPrecCommand.RunMode.BeforeByteCollection)
                Case "SAVE"
                    lCommand = New BExPrecCommandSave()
                    lCommand.Create(iCommandtable.Select("NAME LIKE '*_" & CStr(lNumber) & "'"), lOffset, iInstance, IBexPrecCommand.RunMode.BeforeByteCollection)
                Case Else
                    Continue For
            End Select
            Try
                ' SortedList.Add throws on a duplicate key. The empty Catch keeps the first
                ' command with a given number and silently drops the later ones.
                lreturn.Add(lNumber, lCommand)
            Catch
            End Try
        Next

        Return lreturn
    End Function
End Class
