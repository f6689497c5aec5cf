Option Explicit On

Public Class BExPrecCommandCreateHeader
    Implements IBexPrecCommand
    Private pinstance As BexExcelPrecDll
    Private pHeaderLeft As String
    Private pHeaderMiddle As String
    Private pheaderRight As String
    Private pRunmode As IBexPrecCommand.RunMode

    Public Sub Run() Implements IBexPrecCommand.Run
        Dim lapp As Object = pinstance.ExcelApp
        Try
            ' The three texts go to the add-in macro in left, middle, right order. A part with no
            ' matching parameter is passed as Nothing.
            lapp.run("sapbexp.xla!CreateHeader", pHeaderLeft, pHeaderMiddle, pheaderRight)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Create must run before Run, because Run reads the Excel application from the instance stored
    ''' here.
    ''' </summary>
    Public Sub Create(ByVal iParams() As DataRow, ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As BExPrecInstance.IBexPrecCommand.RunMode = IBexPrecCommand.RunMode.BeforeByteCollection) Implements IBexPrecCommand.Create
        Dim lparameter As DataRow
        Dim lkey As String
        pinstance = iInstance
        pRunmode = iRunMode

        '' fetch parameters from dictionary above and set into precalc command protocol
        For Each lparameter In iParams
            '' strip off the number
            lkey = CStr(lparameter(0)).Substring(0, CStr(lparameter(0)).Length - iOffset)
            ' The key is the name minus its last iOffset characters. For example,
            ' "HEADER_RIGHT_12" with iOffset 2 becomes "HEADER_RIGHT_". Names that match no header
            ' constant are ignored, and a repeated key overwrites the earlier value.
            Select Case lkey
                Case BExPrecInstConst.Commands.cHeaderLeft
                    pHeaderLeft = CStr(lparameter(1))
                Case BExPrecInstConst.Commands.cHeaderMiddle
                    pHeaderMiddle = CStr(lparameter(1))
                Case BExPrecInstConst.Commands.cHeaderRight
                    pheaderRight = CStr(lparameter(1))
            End Select
        Next
    End Sub

    Public ReadOnly Property GetRunMode() As IBexPrecCommand.RunMode Implements IBexPrecCommand.GetRunMode
        Get
            Return pRunmode
        End Get
    End Property
End Class
