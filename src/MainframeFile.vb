' Name and type of one directory entry returned by the EMP client's ListDirectory. Type converts
' the stored byte, so codes other than 4, 8 and 10 give unnamed enum values; ListDirectory and
' ListRamConfigFiles read only Name.
Partial Public Class Mainframe
    Public Class MainframeFile
        Private _Type As Byte
        Private _Name As String

        Public ReadOnly Property Type() As MainframeFileType
            Get
                Return CType(_Type, MainframeFileType)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Friend Sub New(ByVal type As Byte, ByVal name As String)
            _Type = type
            _Name = name
        End Sub

        Public Enum MainframeFileType As Byte
            Directory = 4
            Regular = 8
            SymLink = 10
        End Enum

    End Class
End Class
