' Stand-in for Excel's Workbooks collection; it is not Excel.
Public Class Workbooks

    Private ReadOnly pBooks As New List(Of Workbook)
    Friend Property Active As Workbook

    Default Public ReadOnly Property Item(ByVal Name As String) As Workbook
        Get
            Dim lBook As Workbook = Find(Name)
            If lBook Is Nothing Then Throw New COMException("Subscript out of range")
            Return lBook
        End Get
    End Property

    ''' <summary>Reads the file, so a missing one throws, and makes it the active workbook.</summary>
    Public Function Open(ByVal FileName As String) As Workbook
        Active = New Workbook(Me, FileName)
        pBooks.Add(Active)
        Return Active
    End Function

    Public Sub Close()
        pBooks.Clear()
        Active = Nothing
    End Sub

    ''' <summary>The open workbook of that name, in any case, or Nothing.</summary>
    Friend Function Find(ByVal Name As String) As Workbook
        Return pBooks.Find(Function(iBook) String.Equals(iBook.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Sub Remove(ByVal Book As Workbook)
        pBooks.Remove(Book)
        Active = pBooks.LastOrDefault()
    End Sub

End Class
