Option Strict On
Option Explicit On

''' <summary>
''' An implementer stores its parameters in Create and acts on them in Run. GetRunMode returns the
''' mode passed to Create.
''' </summary>
Public Interface IBexPrecCommand
    Enum RunMode
        ''' <summary>
        ''' The processor creates every command with BeforeByteCollection.
        ''' </summary>
        BeforeByteCollection = 0
        AfterByteCollection = 1
    End Enum
    Sub Run()
    Sub Create(ByVal iParams() As DataRow, ByVal iOffset As Integer, ByVal iInstance As BexExcelPrecDll, Optional ByVal iRunMode As IBexPrecCommand.RunMode = IBexPrecCommand.RunMode.BeforeByteCollection)
    ReadOnly Property GetRunMode() As IBexPrecCommand.RunMode
End Interface
