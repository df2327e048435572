' Edits the unit's login accounts for the Compatibility route by reading and writing its passwd
' file over the primary FTP session. Download turns each colon-separated line into a User,
' skipping legacy accounts; Add and Remove change only the local list, and nothing reaches the
' unit until Upload writes every held user back as the whole file. The file path depends on
' whether the main board's name contains "MFR/1", so the main board's text file must be loaded
' first.
Imports MyClasses.CommunicationProtocols

Partial Public Class Mainframe
    Partial Public Class Compatibility

        Public Class UserCollection
            Inherits CollectionBase

            Private parent As Mainframe

            Friend Sub New(ByVal parent As Mainframe)
                Me.parent = parent
            End Sub

            Public Sub Download()
                ' Cleared first, so a failed download leaves the list empty.
                InnerList.Clear()

                Dim userFilePath As String
                If parent._MainBoard.BoardName.Contains("MFR/1") Then
                    userFilePath = "/usr/etc/passwd"
                Else
                    userFilePath = "/etc/passwd"
                End If

                Dim FileStream As Byte() = parent._Mfr2Compatibility.FTP.PrimarySession.DownloadStream(userFilePath)
                Dim FileString As String = ""
                For Each ch As Byte In FileStream
                    FileString &= Chr(ch)
                Next

                ' Empty lines, such as the one after the final LF, are skipped; every other line
                ' needs seven colon-separated fields for the User constructor.
                For Each line As String In FileString.Split(vbLf)
                    If line.Length = 0 Then Continue For
                    Dim items As String() = line.Split(":")
                    'check if user is a legacy user
                    If items(0) = "super_user" OrElse items(0) = "normal_user" OrElse _
                            items(1) = "*" Then
                        ' Skipped lines are not kept, and Upload writes only held users, so they
                        ' are absent from the uploaded file.
                        Continue For
                    End If
                    Me.InnerList.Add(New User(line))
                Next
            End Sub

            ''' <summary>
            ''' Each user becomes one line ending in LF (byte 10); with no users an empty file is
            ''' uploaded.
            ''' </summary>
            Public Sub Upload()
                'build filestream
                Dim Lines(Count - 1) As String
                For a As Integer = 0 To Count - 1
                    Lines(a) = Me(a).ToString
                Next

                Dim FileStream() As Byte = New Byte() {}
                For Each line As String In Lines
                    For Each c As Char In line
                        Array.Resize(FileStream, FileStream.Length + 1)
                        FileStream(FileStream.Length - 1) = Asc(c)
                    Next
                    'add linefeed
                    Array.Resize(FileStream, FileStream.Length + 1)
                    FileStream(FileStream.Length - 1) = 10
                Next

                Dim userFilePath As String
                If parent._MainBoard.BoardName.Contains("MFR/1") Then
                    userFilePath = "/usr/etc/passwd"
                Else
                    userFilePath = "/etc/passwd"
                End If
                parent._Mfr2Compatibility.FTP.PrimarySession.UploadStream(FileStream, userFilePath)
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

            Public Overloads Sub Add(ByVal newUser As User)
                InnerList.Add(newUser)
            End Sub

            Public Overloads Sub Remove(ByVal Username As String)
                ' An unknown name gives Nothing, and removing Nothing from the list does nothing.
                InnerList.Remove(User(Username))
            End Sub

            ''' <summary>
            ''' Starts at Gid * 100, takes the highest Uid in that group above it, and adds 1: for
            ''' Gid 5 with users 503 and 507 it returns 508, with none it returns 501. Users of
            ''' other groups are ignored.
            ''' </summary>
            Public Function GetFirstFreeUid(ByVal Gid As Integer) As Integer
                Dim Uid As Integer = Gid * 100
                For Each u As User In InnerList
                    If u.Gid = Gid AndAlso u.Uid > Uid Then Uid = u.Uid
                Next
                Uid += 1
                Return Uid
            End Function

        End Class

        Public Class User
            Public Username As String
            Public CryptedPassword As String
            Public Uid As Integer
            Public Gid As Integer
            Public Gecos As String
            Public HomeDir As String
            Public UserShell As String


            Public Sub New(ByVal Username As String, ByVal CryptedPassword As String, ByVal Uid As Integer, _
                           ByVal Gid As Integer, ByVal Gecos As String, ByVal HomeDir As String, ByVal UserShell As String)
                Me.Username = Username
                Me.CryptedPassword = CryptedPassword
                Me.Uid = Uid
                Me.Gid = Gid
                Me.Gecos = Gecos
                Me.HomeDir = HomeDir
                Me.UserShell = UserShell
            End Sub

            ''' <summary>
            ''' Fields follow passwd order: name, password, uid, gid, gecos, home, shell; uid and
            ''' gid must be numeric or CType throws.
            ''' </summary>
            Protected Friend Sub New(ByVal PasswdLine As String)
                Dim items As String() = PasswdLine.Split(":")
                Username = items(0)
                CryptedPassword = items(1)
                Uid = CType(items(2), Integer)
                Gid = CType(items(3), Integer)
                Gecos = items(4)
                HomeDir = items(5)
                UserShell = items(6)
            End Sub

            ''' <summary>
            ''' Shadows rather than Overrides, so this format is used only through a User-typed
            ''' reference, as in Upload; it rebuilds the line Download parsed.
            ''' </summary>
            Public Shadows Function ToString() As String
                Return Username & ":" & CryptedPassword & ":" & Uid & ":" & Gid & _
                    ":" & Gecos & ":" & HomeDir & ":" & UserShell
            End Function


        End Class
    End Class
End Class
