Option Explicit On

Public Class BExPrecCommandCreateFooter
    Implements IBexPrecCommand

    Private pinstance As BexExcelPrecDll
    Private pFooterLeft As String
    Private pFooterMiddle As String
    Private pFooterRight As String
    Private pRunmode As IBexPrecCommand.RunMode

    Public Sub Run() Implements BExPrecInstance.IBexPrecCommand.Run
        Dim lapp As Object = pinstance.ExcelApp
        Try
            ' The three texts go to the add-in macro in left, middle, right order. A part with no
            ' matching parameter is passed as Nothing.
            lapp.run("sapbexp.xla!CreateFooter", pFooterLeft, pFooterMiddle, pFooterRight)
        Catch ex As Exception
            ' Rethrowing keeps the original exception and stack for the caller.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Create must run before Run, because Run reads the Excel application from the instance stored
    ''' here.
    ''' </summary>
    Public Sub Create(ByVal iParams() As DataRow, ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As BExPrecInstance.IBexPrecCommand.RunMode = IBexPrecCommand.RunMode.BeforeByteCollection) Implements BExPrecInstance.IBexPrecCommand.Create
        Dim lparameter As DataRow
        Dim lkey As String
        pinstance = iInstance
        pRunmode = iRunMode

        '' fetch parameters from dictionary above and set into precalc command protocol
        For Each lparameter In iParams
            '' strip off the number
            lkey = CStr(lparameter(0)).Substring(0, CStr(lparameter(0)).Length - iOffset)
            ' The key is the name minus its last iOffset characters. For example, "FOOTER_LEFT_3"
            ' with iOffset 1 becomes "FOOTER_LEFT_". Names that match no footer constant are
            ' ignored, and a repeated key overwrites the earlier value.
            Select Case lkey
                Case BExPrecInstConst.Commands.cFooterLeft
                    pFooterLeft = CStr(lparameter(1))
                Case BExPrecInstConst.Commands.cFooterMiddle
                    pFooterMiddle = CStr(lparameter(1))
                Case BExPrecInstConst.Commands.cFooterRight
                    pFooterRight = CStr(lparameter(1))
            End Select
        Next
    End Sub

    Public ReadOnly Property GetRunMode() As BExPrecInstance.IBexPrecCommand.RunMode Implements BExPrecInstance.IBexPrecCommand.GetRunMode
        Get
            Return pRunmode
        End Get
    End Property
End Class
