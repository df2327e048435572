' Board keeps one board's menu variables, loaded from its text file in
' "/tmp/user_ram/menu/Current/" under a name chosen by its location. DownloadTextFile fetches that
' file, retrying until it ends with "end", parses it through TextFile, and either rebuilds the
' variables or updates only their current values, raising TextfileChanged when anything differed.
' Alarm state comes from the mainframe's AlarmList, so DownloadAlarmList must have run for
' IsAlarmed and IsEmpty to be current. GetTextFile and SaveTextFile turn the variables back into
' text-file form.
Partial Public Class Mainframe
    Partial Public Class Board
        Protected Friend _ParentMainframe As Mainframe
        Protected Friend _TextFileName As String
        ''' <summary>
        ''' SNMP node of this board: 1 for the main board, location + 2 for slots, 13 and 14 for the
        ''' power supplies, as passed in by Mainframe and BoardCollection.
        ''' </summary>
        Protected Friend _SlotOidNode As Byte
        Protected Friend _Location As BoardLocation
        Protected Friend _BoardName As String
        Protected Friend _Variables As New MenuVariableCollection
        ''' <summary>
        ''' Raw bytes of the last download, kept after DoDownload returns.
        ''' </summary>
        Protected Friend stream As Byte()
        ''' <summary>
        ''' DoDownload stores failures here instead of throwing; DownloadTextFile clears it first
        ''' and rethrows it afterwards.
        ''' </summary>
        Protected Friend DownloadException As Exception
        Protected Friend _InitialTimeout As Integer = 20000
        Protected Friend _MinimumTimeout As Integer = 5000

        ''' <summary>
        ''' The text file name follows the location: slot 3 uses "slot3.txt", while the power
        ''' supplies and the main board have fixed names.
        ''' </summary>
        Protected Friend Sub New(ByVal boardLoc As BoardLocation, ByVal slotNode As Byte, ByVal parent As Mainframe)
            _Location = boardLoc
            If boardLoc = BoardLocation.Main Then
                _TextFileName = "ekmfr.txt"
            ElseIf boardLoc = BoardLocation.HpPSU Then
                _TextFileName = "hp_psu.txt"
            ElseIf boardLoc = BoardLocation.LpPSU Then
                _TextFileName = "lp_psu.txt"
            Else
                _TextFileName = "slot" & CInt(boardLoc) & ".txt"
            End If
            _SlotOidNode = slotNode
            _ParentMainframe = parent
        End Sub

#Region "properties"
        Public ReadOnly Property ParentMainframe() As Mainframe
            Get
                Return _ParentMainframe
            End Get
        End Property

        Public ReadOnly Property BoardName() As String
            Get
                Return _BoardName
            End Get
        End Property

        Public ReadOnly Property SlotOidNode() As Byte
            Get
                Return _SlotOidNode
            End Get
        End Property

        Public ReadOnly Property Location() As BoardLocation
            Get
                Return _Location
            End Get
        End Property

        Public ReadOnly Property Variables() As MenuVariableCollection
            Get
                Return _Variables
            End Get
        End Property

        Public Property InitialTimeout() As Integer
            Get
                Return _InitialTimeout
            End Get
            Set(ByVal value As Integer)
                _InitialTimeout = value
            End Set
        End Property

        Public Property MinimumTimeout() As Integer
            Get
                Return _MinimumTimeout
            End Get
            Set(ByVal value As Integer)
                _MinimumTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' Reflects AlarmList as last filled by Mainframe.DownloadAlarmList: any alarm at this
        ''' board's location counts.
        ''' </summary>
        Public ReadOnly Property IsAlarmed() As Boolean
            Get
                For Each alarm As Mainframe.AlarmItem In Me._ParentMainframe.AlarmList
                    If alarm.Location = _Location Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True only for an alarm at this location whose value is exactly "Empty"; other alarms at
        ''' the same location are ignored.
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                For Each alarm As Mainframe.AlarmItem In Me._ParentMainframe.AlarmList
                    If alarm.Location = _Location AndAlso alarm.AlarmValue = "Empty" Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        Public ReadOnly Property TextFileName() As String
            Get
                Return _TextFileName
            End Get
        End Property

#End Region 'properties

#Region "methods"
        ''' <summary>
        ''' Changed is reset before the download so the event reports only this download's
        ''' differences; a recorded exception is thrown before the event check, so a failed download
        ''' never raises TextfileChanged.
        ''' </summary>
        Public Sub DownloadTextFile()
            DownloadException = Nothing
            Changed = False
            DoDownload()
            If Not DownloadException Is Nothing Then
                Throw DownloadException
            End If
            If Changed Then
                RaiseEvent TextfileChanged(Me)
            End If
        End Sub

        ''' <summary>
        ''' The result holds the same MenuVariable objects, not copies;
        ''' TextFileVariableCollection.Add rewrites each one's _Index to its position here, which
        ''' matches the order it already has in _Variables.
        ''' </summary>
        Public Function GetTextFile() As TextFile
            Dim result As New TextFile
            result._BoardName = _BoardName
            For Each v As MenuVariable In _Variables
                result.Variables.Add(v)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Each line, including the closing "end", is followed by LF, the same output as
        ''' TextFile.Save.
        ''' </summary>
        Public Sub SaveTextFile(ByVal filePath As String)
            Dim lines() As String = GetTextFile.GetLines
            Dim strRes As String = ""
            For Each line As String In lines
                strRes &= line & vbLf
            Next
            System.IO.File.WriteAllText(filePath, strRes)
        End Sub

        ''' <summary>
        ''' Matches whole submenus of the path, so "Output" matches "Output\Level" and "Out" does not.
        ''' </summary>
        Public Function ContainsSubmenu(ByVal SubmenuName As String) As Boolean
            For Each v As MenuVariable In _Variables
                If ("\" & v.Path & "\").Contains("\" & SubmenuName & "\") Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Only the last submenu of each path is compared, so variables directly under a submenu of
        ''' that name are returned: path "Output\Fine" matches "Fine" but not "Output". Root
        ''' variables have path "", so an empty name returns them.
        ''' </summary>
        Public Function GetSubMenu(ByVal SubmenuName As String) As MenuVariableCollection
            Dim varList As New MenuVariableCollection
            For Each item As MenuVariable In _Variables
                Dim Path() As String = item.Path.Split("\")
                If Path.Length > 0 AndAlso Path(Path.Length - 1) = SubmenuName Then
                    varList.Add(item)
                End If
            Next
            Return varList
        End Function

        ''' <summary>
        ''' Both routes end in SetFromLines; SetFromStream splits at LF only, so any CR stays on the
        ''' end of each line.
        ''' </summary>
        Public Sub SetFromFile(ByVal FilePath As String)
            Dim Lines() As String = System.IO.File.ReadAllLines(FilePath)
            SetFromLines(Lines)
        End Sub

        Public Sub SetFromStream(ByVal StringStream As String)
            Dim Lines() As String = StringStream.Split(vbLf)
            SetFromLines(Lines)
        End Sub

        ''' <summary>
        ''' Up to three attempts, 100 ms apart, until the text ends with the line "end"; failures go
        ''' into DownloadException and the method returns without throwing.
        ''' </summary>
        Private Sub DoDownload()
            Dim remotePath As String = "/tmp/user_ram/menu/Current/" & _TextFileName
            Dim tryCounter As Integer = 0
            Dim stringStream As String
            Dim Lines() As String
            Do
                tryCounter += 1

                Try
                    ' A download error ends the method at once, without another attempt.
                    stream = _ParentMainframe.DownloadFile(remotePath)
                Catch ex As Exception
                    DownloadException = ex
                    Exit Sub
                End Try

                ' An empty file leaves the variables and board name as they were and records no
                ' error.
                If stream.Length = 0 Then
                    Exit Sub
                End If

                stringStream = ""
                ' Each byte becomes one character.
                For a As Integer = 0 To stream.Length - 1
                    stringStream &= Chr(stream(a))
                Next

                Lines = stringStream.Split(vbLf)

                'if not the whole file is downloaded, try again
                While Lines(Lines.Length - 1).Length = 0
                    ' Trailing empty lines are dropped so that a file ending with "end" and an LF
                    ' is recognized as complete.
                    Array.Resize(Lines, Lines.Length - 1)
                End While
                If Lines(Lines.Length - 1) = "end" Then Exit Do
                ' After the third attempt without "end" the file counts as corrupted.
                If tryCounter > 2 Then
                    DownloadException = New Exception("file is corrupted.")
                    Exit Sub
                Else
                    'try again
                    Wait(100)
                End If
            Loop

            Try
                ' Parsing runs once, only on a complete file; its error is recorded like a
                ' download error.
                SetFromLines(Lines)
            Catch ex As Exception
                DownloadException = ex
            End Try

            'slot1 board (if exists) could block the ftp session for a lot of time)
            'in order to prevent this it's closed the ftp session for slot1
            If Not _ParentMainframe.UseEmp AndAlso _SlotOidNode = 1 AndAlso _BoardName IsNot Nothing AndAlso _BoardName.Contains("MFR/1") Then
                _ParentMainframe.Mfr2Compatibility.FTP.PrimarySession.StayConnected = False
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the variables when the file has variables and their count differs from the
        ''' current one, for example after a board change from 40 to 42 variables, and sets Changed;
        ''' otherwise it copies only current values by index.
        ''' </summary>
        Private Sub SetFromLines(ByVal Lines() As String)
            Dim tf As New TextFile(Lines)
            _BoardName = tf.BoardName
            If tf.Variables.Count > 0 AndAlso tf.Variables.Count <> _Variables.Count Then
                _Variables.Clear()
                For Each item As TextFile.TextFileVariable In tf.Variables
                    Dim v As New MenuVariable(Me, item)
                    _Variables.Add(v)
                Next
                Changed = True
                Exit Sub
            End If

            ' With equal counts each parsed variable's value goes to the variable at the same
            ' position; a file with no variables changes nothing but the board name.
            For Each item As TextFile.TextFileVariable In tf.Variables
                Dim var As MenuVariable = _Variables(item._Index)
                If var IsNot Nothing Then
                    ' Raw strings are compared and assigned directly, bypassing the CurrentValue
                    ' setter, so a change only in padding also counts as a change and the value
                    ' keeps the file's padding.
                    If var._CurrentValue <> item._CurrentValue Then
                        Changed = True
                    End If
                    var._CurrentValue = item._CurrentValue
                End If
            Next
        End Sub

        ''' <summary>
        ''' Set by SetFromLines, read by DownloadTextFile.
        ''' </summary>
        Private Changed As Boolean
        Public Event TextfileChanged(ByVal sender As Board)
#End Region 'methods

        ''' <summary>
        ''' Numbered like TextFileVariable.TextFileVariableType; TextFile compares variable types
        ''' against these values.
        ''' </summary>
        Public Enum VariableType As Byte
            NetAddress = 0
            Continuous = 1
            Discrete = 2
            Text = 3
        End Enum
    End Class
End Class
