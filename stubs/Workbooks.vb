' Stand-in for Excel's Workbooks collection; it is not Excel.
Public Class Workbooks

    Private ReadOnly pBooks As New List(Of Workbook)

    ''' <summary>The workbook opened last of those still open, or Nothing.</summary>
    Friend ReadOnly Property Active As Workbook
        Get
            Return pBooks.LastOrDefault()
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Name As String) As Workbook
        Get
            Dim lBook As Workbook = Find(Name)
            If lBook Is Nothing Then Throw New COMException("Subscript out of range")
            Return lBook
        End Get
    End Property

    ''' <summary>Reads the file, so a missing one throws, and makes it the active workbook.</summary>
    Public Function Open(ByVal FileName As String) As Workbook
        pBooks.Add(New Workbook(Me, FileName))
        Return Active
    End Function

    Public Sub Close()
        pBooks.Clear()
    End Sub

    ''' <summary>The open workbook of that name, in any case, or Nothing.</summary>
    Friend Function Find(ByVal Name As String) As Workbook
        Return pBooks.Find(Function(iBook) String.Equals(iBook.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Sub Remove(ByVal Book As Workbook)
        pBooks.Remove(Book)
    End Sub

End Class
