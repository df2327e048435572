' Holds the ten slot boards at positions 0 to 9, where the position equals the slot location, each
' created with SNMP node slot + 2, so slot 0 is node 2. Every board's TextfileChanged, including
' that of a board assigned through the indexer, is relayed as the collection's own event, which
' Mainframe raises again.
Partial Public Class Mainframe
    <Serializable()> _
    Partial Public Class BoardCollection
        Inherits CollectionBase

        Default Public Property Board(ByVal slot As Byte) As Board
            Get
                Return CType(Me.InnerList(slot), Board)
            End Get
            Set(ByVal Value As Board)
                AddHandler Value.TextfileChanged, AddressOf OnTextfileChanged
                Me.InnerList(slot) = Value
            End Set
        End Property

        Friend Sub New(ByVal parentMainframe As Mainframe)
            'The collection contains 10 slots - from 0 to 9
            For a As Byte = 0 To 9
                Dim tmpBoard = New Board(CType(a, Board.BoardLocation), a + 2, parentMainframe)
                AddHandler tmpBoard.TextfileChanged, AddressOf OnTextfileChanged
                Me.InnerList.Add(tmpBoard)
            Next
        End Sub


        Private Sub OnTextfileChanged(ByVal sender As Board)
            RaiseEvent TextfileChanged(sender)
        End Sub

        Protected Friend Event TextfileChanged(ByVal sender As Board)

    End Class
End Class
