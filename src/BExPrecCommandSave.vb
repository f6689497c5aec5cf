Option Explicit On

Public Class BExPrecCommandSave
    Implements IBexPrecCommand

    Private pinstance As BexExcelPrecDll
    Private pFilename As String
    Private pRunmode As BExPrecInstance.IBexPrecCommand.RunMode

    Public Sub Run() Implements BExPrecInstance.IBexPrecCommand.Run
        ' If no file-name parameter was present in Create, Save does nothing.
        If pFilename Is Nothing Then Exit Sub
        Dim lapp As Object = pinstance.ExcelApp
        Try
            ' The late-bound SaveAs saves the active workbook of this instance's Excel application
            ' under the name exactly as given.
            lapp.ActiveWorkbook.SaveAs(pFilename)
        Catch ex As Exception
            ' Rethrowing keeps the original exception for the caller.
            Throw
        End Try

    End Sub

    Public Sub Create(ByVal iParams() As DataRow, ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As BExPrecInstance.IBexPrecCommand.RunMode = IBexPrecCommand.RunMode.BeforeByteCollection) Implements BExPrecInstance.IBexPrecCommand.Create
        Dim lparameter As DataRow
        Dim lkey As String
        pinstance = iInstance
        pRunmode = iRunMode

        '' fetch parameters from dictionary above and set into precalc command protocol
        For Each lparameter In iParams
            '' strip off the number
            lkey = CStr(lparameter(0)).Substring(0, CStr(lparameter(0)).Length - iOffset)
            ' The only parameter read is the one keyed by cFileName. A repeated key overwrites the
            ' earlier value.
            Select Case lkey
                Case BExPrecInstConst.Commands.cFileName
                    pFilename = CStr(lparameter(1))
            End Select
        Next
    End Sub

    Public ReadOnly Property GetRunMode() As IBexPrecCommand.RunMode Implements IBexPrecCommand.GetRunMode
        Get
            Return pRunmode
        End Get
    End Property
End Class
