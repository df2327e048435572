' Keeps the EMP route's user accounts as name and read-only flag only. Download replaces the list
' with the users the EMP client reports, and Add asks the unit first, adding locally only when
' UserAdd returns. User.Modify raises OnModify, which the collection handles by sending the change
' to the unit and downloading the list again, so the modified User is replaced by a new object.
Partial Public Class Mainframe
    Public Class UserCollection
        Inherits CollectionBase

        Private parent As Mainframe

        Friend Sub New(ByVal parent As Mainframe)
            Me.parent = parent
        End Sub

        Public Sub Download()
            InnerList.Clear()
            ' Each reported user is copied into a new User hooked to User_OnModify, so Modify on
            ' any listed user reaches the unit.
            For Each u As User In parent.EmpClient.UserList(2000)
                Dim newUser As New User(u.Username, u.ReadOnlyUser)
                AddHandler newUser.OnModify, AddressOf User_OnModify
                InnerList.Add(newUser)
            Next
        End Sub

        Default Public ReadOnly Property User(ByVal Index As Integer) As User
            Get
                Return CType(InnerList(Index), User)
            End Get
        End Property

        ''' <summary>
        ''' First user with that exact name, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property User(ByVal Username As String) As User
            Get
                For Each u As User In InnerList
                    If u.Username = Username Then Return u
                Next
                Return Nothing
            End Get
        End Property


        Public Shadows ReadOnly Property Count As Integer
            Get
                Return MyBase.Count
            End Get
        End Property

        Public Overloads Sub Add(ByVal Username As String, ByVal Password As String, ByVal ReadOnlyUser As Boolean)
            Try
                parent.EmpClient.UserAdd(Username, Password, ReadOnlyUser, 2000)
                Dim u As New User(Username, ReadOnlyUser)
                AddHandler u.OnModify, AddressOf User_OnModify
                InnerList.Add(u)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The device deletion happens before the local entry, if any, is detached and removed.
        ''' </summary>
        Public Overloads Sub Remove(ByVal Username As String)
            Try
                parent.EmpClient.UserDelete(Username, 2000)
                If User(Username) IsNot Nothing Then RemoveHandler User(Username).OnModify, AddressOf User_OnModify
                InnerList.Remove(User(Username))
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The device finds the user by name; the list is downloaded again once it accepts.
        ''' </summary>
        Private Sub User_OnModify(ByVal NewUsername As String, ByVal NewPassword As String, ByVal ReadOnlyUser As Boolean)
            parent.EmpClient.UserModify(NewUsername, NewPassword, ReadOnlyUser, 2000)
            Download()
        End Sub

    End Class

    Public Class User
        Private _Username As String
        Private _ReadOnlyUser As Boolean


        Public ReadOnly Property Username() As String
            Get
                Return _Username
            End Get
        End Property

        Public ReadOnly Property ReadOnlyUser() As Boolean
            Get
                Return _ReadOnlyUser
            End Get
        End Property


        Protected Friend Sub New(ByVal Username As String, ByVal ReadOnlyUser As Boolean)
            _Username = Username
            _ReadOnlyUser = ReadOnlyUser
        End Sub

        ''' <summary>
        ''' Only raises OnModify; the fields here stay as they are, and the collection's handler
        ''' replaces this object by downloading the list again. Without a handler nothing happens.
        ''' </summary>
        Public Sub Modify(ByVal NewUsername As String, ByVal NewPassword As String, ByVal ReadOnlyUser As Boolean)
            RaiseEvent OnModify(NewUsername, NewPassword, ReadOnlyUser)
        End Sub

        Protected Friend Event OnModify(ByVal NewUsername As String, ByVal NewPassword As String, ByVal ReadOnlyUser As Boolean)

    End Class
End Class
