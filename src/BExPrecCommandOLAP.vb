Option Explicit On

Public Class BExPrecCommandOLAP

    Implements com.sap.bi.et.precalculation.BExPrecInstance.IBexPrecCommand
    Private pinstance As BexExcelPrecDll
    ''' <summary>
    ''' Two columns per input row: column 0 holds the argument name and column 1 its value. Rows for
    ''' the query name and the command row itself stay Nothing.
    ''' </summary>
    Private pArgs(,) As String
    Private pQueryname As String
    Private pRunmode As IBexPrecCommand.RunMode

    Public Sub Create(ByVal iParams() As DataRow, ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As BExPrecInstance.IBexPrecCommand.RunMode = IBexPrecCommand.RunMode.BeforeByteCollection) Implements BExPrecInstance.IBexPrecCommand.Create

        Dim lcnt As Integer
        Dim lparameter As DataRow
        Dim lkey As String

        ' There is one row per parameter, so row lcnt matches iParams(lcnt). An empty input gives
        ' an upper bound of -1, which means no rows.
        ReDim pArgs(iParams.GetLength(0) - 1, 1)
        pinstance = iInstance
        pRunmode = iRunMode

        '' fetch parameters from dictionary above and set into precalc command protocol
        For lcnt = 0 To iParams.Length - 1
            lparameter = iParams(lcnt)
            '' strip off the number
            lkey = CStr(lparameter(0)).Substring(0, CStr(lparameter(0)).Length - iOffset)
            ' With iOffset 1, "OLAPCMD_1" becomes "OLAPCMD_" and "CMD_1" becomes "CMD_". The
            ' latter matches CommandPrefix and is skipped.
            Select Case lkey
                Case "QUERYNAME_"
                    pQueryname = CStr(lparameter(1))
                Case "OLAPCMD_"
                    pArgs(lcnt, 0) = "CMD"
                    pArgs(lcnt, 1) = CStr(lparameter(1))
                Case BExPrecInstConst.Commands.CommandPrefix
                    ' do nothing
                Case Else
                    ' Stripping one extra character also drops the underscore, so "ABC_2" with
                    ' iOffset 1 is stored as "ABC".
                    pArgs(lcnt, 0) = CStr(lparameter(0)).Substring(0, CStr(lparameter(0)).Length - (iOffset + 1))
                    pArgs(lcnt, 1) = CStr(lparameter(1))
            End Select
        Next

    End Sub

    Public Sub Run() Implements com.sap.bi.et.precalculation.BExPrecInstance.IBexPrecCommand.Run
        ' The whole argument table goes to the add-in macro unchanged. Nothing here catches
        ' errors.
        pinstance.ExcelApp.run("sapbexp.xla!PerformOlapCommand", pQueryname, pArgs)
    End Sub

    Public ReadOnly Property GetRunMode() As BExPrecInstance.IBexPrecCommand.RunMode Implements BExPrecInstance.IBexPrecCommand.GetRunMode
        Get
            Return pRunmode
        End Get
    End Property
End Class
