''' <summary>
''' Tag=value pairs joined by Separator (";" unless set), for example "default=10;123456=11;".
''' A pair splits at its first "=", so a value may hold "=" itself; a tag with no "=" is present
''' with an empty value. Tags are matched ignoring case and keep the order they were added in.
''' </summary>
Public Class TaggedValues

    Private mcolTags As New List(Of String)
    Private mcolValues As New List(Of String)
    Private mstrSeparator As String = ";"

    Public Property Separator() As String
        Get
            Return mstrSeparator
        End Get
        Set(ByVal value As String)
            mstrSeparator = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Dim strText As String = ""
            For lngIndex As Integer = 0 To mcolTags.Count - 1
                If lngIndex > 0 Then strText = strText & mstrSeparator
                strText = strText & mcolTags(lngIndex) & "=" & mcolValues(lngIndex)
            Next
            Return strText
        End Get
        Set(ByVal value As String)
            mcolTags.Clear()
            mcolValues.Clear()
            ' Empty pieces, such as the one after a trailing separator, hold no tag.
            For Each strPair As String In Split(If(value, ""), mstrSeparator)
                If Len(strPair) > 0 Then
                    Dim lngPos As Integer = InStr(strPair, "=")
                    If lngPos = 0 Then
                        Add(strPair, "")
                    Else
                        Add(Left(strPair, lngPos - 1), Mid(strPair, lngPos + 1))
                    End If
                End If
            Next
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolTags.Count
        End Get
    End Property

    ''' <summary>
    ''' True when the tag is present, whatever its value.
    ''' </summary>
    Default Public ReadOnly Property Exists(ByVal Tag As String) As Boolean
        Get
            Return IndexOf(Tag) >= 0
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Tag As String, Optional ByVal DefaultValue As String = "") As String
        Get
            Dim lngIndex As Integer = IndexOf(Tag)
            If lngIndex < 0 Then Return DefaultValue
            Return mcolValues(lngIndex)
        End Get
    End Property

    ''' <summary>
    ''' A tag already present keeps its place and takes the new value.
    ''' </summary>
    Public Sub Add(ByVal Tag As String, ByVal Value As String)
        Dim lngIndex As Integer = IndexOf(Tag)
        If lngIndex < 0 Then
            mcolTags.Add(Tag)
            mcolValues.Add(Value)
        Else
            mcolValues(lngIndex) = Value
        End If
    End Sub

    Public Sub Remove(ByVal Tag As String)
        Dim lngIndex As Integer = IndexOf(Tag)
        If lngIndex >= 0 Then
            mcolTags.RemoveAt(lngIndex)
            mcolValues.RemoveAt(lngIndex)
        End If
    End Sub

    Private Function IndexOf(ByVal Tag As String) As Integer
        Return mcolTags.FindIndex(Function(strTag) String.Equals(strTag, Tag, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
