''' <summary>
''' A comma separated list whose items are counted from 1, for example "V,A" holds Item(1) "V"
''' and Item(2) "A". Items are trimmed, and Exists ignores case.
''' </summary>
Public Class CommaList

    Private mcolItems As New List(Of String)

    Public Property Text() As String
        Get
            Return String.Join(",", mcolItems)
        End Get
        Set(ByVal value As String)
            mcolItems.Clear()
            If Len(value) > 0 Then
                For Each strItem As String In Split(value, ",")
                    Add(strItem)
                Next
            End If
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Index As Integer) As String
        Get
            Return mcolItems(Index - 1)
        End Get
    End Property

    Public Function Exists(ByVal Value As String) As Boolean
        Return mcolItems.Exists(Function(strItem) String.Equals(strItem, Trim(Value), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub Add(ByVal Value As String)
        mcolItems.Add(Trim(Value))
    End Sub

End Class
