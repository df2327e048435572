Partial Public Class Mainframe
    ''' <summary>
    ''' A dotted firmware revision such as "1.150". Parts are compared one by one as integers, so
    ''' "1.150" is above "1.99"; a missing part counts as 0. Empty is lower than any revision.
    ''' </summary>
    Public Class FirmwareRevision
        Private _Parts() As Integer
        Private _Revision As String

        Public Sub New(ByVal revision As String)
            _Revision = revision
            Dim items() As String = revision.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
            ReDim _Parts(items.Length - 1)
            For a As Integer = 0 To items.Length - 1
                _Parts(a) = CType(items(a), Integer)
            Next
        End Sub

        Public Shared ReadOnly Property Empty() As FirmwareRevision
            Get
                Return New FirmwareRevision("")
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return _Parts.Length = 0
            End Get
        End Property

        Public Function IsGreaterOrEqualsTo(ByVal revision As String) As Boolean
            Return Not IsEmpty AndAlso CompareTo(New FirmwareRevision(revision)) >= 0
        End Function

        Public Function IsLowerThen(ByVal revision As String) As Boolean
            Return IsEmpty OrElse CompareTo(New FirmwareRevision(revision)) < 0
        End Function

        ''' <summary>
        ''' Negative, zero or positive as this revision is lower, equal or greater.
        ''' </summary>
        Private Function CompareTo(ByVal other As FirmwareRevision) As Integer
            For a As Integer = 0 To Math.Max(_Parts.Length, other._Parts.Length) - 1
                Dim mine As Integer = If(a < _Parts.Length, _Parts(a), 0)
                Dim theirs As Integer = If(a < other._Parts.Length, other._Parts(a), 0)
                If mine <> theirs Then Return mine.CompareTo(theirs)
            Next
            Return 0
        End Function

        ''' <summary>
        ''' The revision as it was read, such as "2.03".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _Revision
        End Function
    End Class
End Class
