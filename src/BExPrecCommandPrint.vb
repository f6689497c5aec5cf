Option Strict On
Option Explicit On

Public Class BExPrecCommandPrint

    Implements com.sap.bi.et.precalculation.BExPrecInstance.IBexPrecCommand

    Private pinstance As BexExcelPrecDll
    Private pPrinter As String
    Private pRunmode As IBexPrecCommand.RunMode


    ''' <summary>
    ''' The only parameter read is the one keyed by cPrinterName. Any other names in the group are
    ''' ignored.
    ''' </summary>
    Public Sub Create(ByVal iParams() As DataRow, ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As IBexPrecCommand.RunMode = IBexPrecCommand.RunMode.BeforeByteCollection) Implements IBexPrecCommand.Create
        Dim lparameter As DataRow
        Dim lkey As String
        pinstance = iInstance
        pRunmode = iRunMode

        '' fetch parameters from dictionary above and set into precalc command protocol
        For Each lparameter In iParams
            '' strip off the number
            lkey = CStr(lparameter(0)).Substring(0, CStr(lparameter(0)).Length - iOffset)
            Select Case lkey
                Case BExPrecInstConst.Commands.cPrinterName
                    pPrinter = CStr(lparameter(1))
            End Select
        Next
    End Sub

    Public Sub Run() Implements com.sap.bi.et.precalculation.BExPrecInstance.IBexPrecCommand.Run
        ' If no printer parameter was present in Create, nothing is printed.
        If pPrinter Is Nothing Then Exit Sub
        ' Printing is handed to StaticMembers, which picks the Excel application by the instance
        ' number.
        StaticMembers.PrintOut(pPrinter, pinstance)
    End Sub

    Public ReadOnly Property GetRunMode() As com.sap.bi.et.precalculation.BExPrecInstance.IBexPrecCommand.RunMode Implements com.sap.bi.et.precalculation.BExPrecInstance.IBexPrecCommand.GetRunMode
        Get
            Return pRunmode
        End Get
    End Property

End Class
