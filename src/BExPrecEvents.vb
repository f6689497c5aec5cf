Option Strict On
Option Explicit On

''' <summary>
''' RaiseEventTracestep raises TraceStep with the same four arguments. Code holding this object can
''' therefore report trace steps to every subscriber of the event.
''' </summary>
Public Class BExPrecEvents
    Public Event TraceStep(ByVal MSGno As Integer, ByVal msgclass As String, ByVal Message As String, ByVal Params() As String)

    Public Sub RaiseEventTracestep(ByVal MSGno As Integer, ByVal msgclass As String, ByVal Message As String, ByVal Params() As String)
        RaiseEvent TraceStep(MSGno, msgclass, Message, Params)
    End Sub
End Class
