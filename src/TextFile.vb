' Parses and writes the board menu text format: the board name on the first line, then lines led
' by ">" markers whose count gives the depth, submenu lines without "=", variable lines with "=",
' and a closing "end". SetFromLines walks the lines keeping the current submenu path and builds
' one TextFileVariable per variable line; GetLines does the reverse, writing submenu headers where
' the path changes. Board parses its downloaded files here and MenuVariable copies the fields, so
' this parser decides the type, width, flags and OID part later used for EMP and SNMP.
' TextFileVariableCollection numbers each variable by its position as it is added.
Partial Public Class Mainframe
    Public Class TextFile
        ''' <summary>
        ''' Friend so Board.GetTextFile can set it without parsing.
        ''' </summary>
        Friend _BoardName As String
        Private _Variables As New TextFileVariableCollection

        ''' <summary>
        ''' ReadAllLines accepts LF or CRLF endings, so both parse alike here.
        ''' </summary>
        Public Sub New(ByVal TextFilePath As String)
            Dim lines() As String = System.IO.File.ReadAllLines(TextFilePath)
            SetFromLines(lines)
        End Sub

        Public Sub New(ByVal TextFileLines() As String)
            SetFromLines(TextFileLines)
        End Sub

        ''' <summary>
        ''' Splits at byte 10 with one character per byte; any CR stays on the line, and text after
        ''' the last LF is dropped, so a stream not ending in LF loses its last line.
        ''' </summary>
        Public Sub New(ByVal TextFileStream As Byte())
            'converts stream into array of string

            Dim lines As New List(Of String)
            Dim line As String = ""
            For Each c As Byte In TextFileStream
                If c <> 10 Then
                    line &= Chr(c)
                Else
                    lines.Add(line)
                    line = ""
                End If
            Next

            SetFromLines(lines.ToArray)
        End Sub

        ''' <summary>
        ''' Empty file for Board.GetTextFile to fill.
        ''' </summary>
        Friend Sub New()

        End Sub

        Public ReadOnly Property BoardName() As String
            Get
                Return _BoardName
            End Get
        End Property

        Public ReadOnly Property Variables() As TextFileVariableCollection
            Get
                Return _Variables
            End Get
        End Property

        ''' <summary>
        ''' Writes the board name, each submenu header where the path changes from the previous
        ''' variable's, the variables, and finally "end".
        ''' </summary>
        Public Function GetLines() As String()
            Dim lines As New List(Of String)
            ' Starts empty so the first variable writes all of its submenu headers.
            Dim previousPath As String = ""

            lines.Add(_BoardName)

            For Each var As TextFileVariable In Variables
                If var.Path.Length <> 0 Then
                    Dim submenuStr() As String = var.Path.Split("\")
                    Dim submenuPath As String = ""
                    For a As Byte = 0 To submenuStr.Length - 1
                        ' A header is written when its path (the submenus up to and including
                        ' it) is not part of the previous variable's path.
                        submenuPath &= submenuStr(a) & "\"
                        ' With previous path "A\B" and current "A\C", "A\" is a prefix of "A\B\"
                        ' and is skipped, while "A\C\" is not and writes ">>C".
                        If Not (previousPath & "\").StartsWith(submenuPath) Then
                            lines.Add(StrDup(a + 1, ">") & submenuStr(a))
                        End If
                    Next
                End If
                ' Root variables set this to "", so the next submenu variable writes all its
                ' headers again.
                previousPath = var.Path

                ' Depth is the number of path parts plus one: path "A\B" gives ">>>" before the
                ' name, and root variables get one ">".
                Dim Level As Byte = var.Path.Split("\").Length + 1
                If var.Path = "" Then Level = 1
                Dim line As String = StrDup(Level, ">") & var.Name & "="
                Select Case var.Type
                    ' Writes the values joined by "|", then "$" and the current value, for example
                    ' "0|1|2$1".
                    Case MyClasses.Mainframe.Board.VariableType.Discrete
                        For Each value As String In var.DiscreteProperties.ValuesList
                            line &= value & "|"
                        Next
                        line = line.Remove(line.Length - 1)
                        line &= "$" & var.CurrentValue

                    Case MyClasses.Mainframe.Board.VariableType.Continuous
                        ' Bottom and upper come from the original text so they round-trip
                        ' unchanged; the step is formatted with DecimalPlaces and a dot, giving
                        ' for example "0:100:0.5$12.5".
                        line &= var.ContinuousProperties.StringBottomValue & ":"
                        line &= var.ContinuousProperties.StringUpperValue & ":"
                        line &= Format(var.ContinuousProperties.StepValue, "0." & StrDup(var.ContinuousProperties.DecimalPlaces, "0")).Replace(",", ".")
                        line &= "$" & var.CurrentValue

                    Case MyClasses.Mainframe.Board.VariableType.NetAddress
                        ' "^" marks a value padded to 15 characters, "@" a trimmed one. "MFR/1"
                        ' boards choose by whether a "Sw Rev" variable exists, other names
                        ' containing "MFR" need revision 1.78 or later for "^" (1.77, or a missing
                        ' "Sw Rev", gives "@"), and all other boards use "^".
                        If _BoardName.Contains("MFR/1") Then
                            If Me._Variables.IndexOf("Sw Rev") <> -1 Then
                                line &= "^" & var.CurrentValue.PadLeft(15)
                            Else
                                line &= "@" & var.CurrentValue.Trim
                            End If
                        ElseIf _BoardName.Contains("MFR") Then
                            Dim sw_rev_subver As Integer
                            Dim sw_rev_ver As Integer
                            If Me._Variables.IndexOf("Sw Rev") <> -1 Then
                                'convert swRev to Double
                                Dim swRevStr As String = _Variables("Sw Rev").CurrentValue.Trim()
                                Dim strRes As String = ""
                                'eliminate all characters not 0-9 .
                                For Each c As Char In swRevStr
                                    Dim ascii As Int32 = Strings.Asc(c)
                                    'end of sw rev
                                    If ascii >= 48 And ascii <= 57 _
                                    OrElse c = "." Then
                                        strRes &= c
                                    End If
                                Next
                                ' The revision text needs a dot, otherwise splitted(1) throws.
                                Dim splitted() As String = strRes.Split(".")
                                sw_rev_ver = CType(splitted(0), Integer)
                                sw_rev_subver = CType(splitted(1), Integer)
                            End If
                            If sw_rev_ver > 1 Or _
                               (sw_rev_ver = 1 And sw_rev_subver >= 78) Then
                                line &= "^" & var.CurrentValue.PadLeft(15)
                            Else
                                line &= "@" & var.CurrentValue.Trim
                            End If
                        Else 'mfr/1
                            line &= "^" & var.CurrentValue.PadLeft(15)
                        End If

                    Case MyClasses.Mainframe.Board.VariableType.Text
                        ' A double quote marks text; the value runs up to the flags.
                        line &= """" & var.CurrentValue
                End Select

                ' Only continuous and discrete variables carry a unit, after "&".
                If var.Type = MyClasses.Mainframe.Board.VariableType.Continuous OrElse _
                    var.Type = MyClasses.Mainframe.Board.VariableType.Discrete Then
                    line &= "&" & var.Unit
                End If
                Dim properties As String = ""
                ' "R" or "RW", then C, S, H and F in that order, for example "(RWH)"; the parser
                ' looks only for the letters, so order does not matter when reading.
                If var.IsReadOnly Then
                    properties = "R"
                Else
                    properties = "RW"
                End If
                If var.IsC Then
                    properties &= "C"
                End If
                If var.IsS Then
                    properties &= "S"
                End If
                If var.IsHidden Then
                    properties &= "H"
                End If
                If var.IsF Then
                    properties &= "F"
                End If

                line &= "(" & properties & ")"
                ' "#" right after the flags marks a power-loop variable.
                If var.IsForPowerLoop Then
                    line &= "#"
                End If
                ' Written only for an OID part read from a file, so variables without one keep the
                ' GetOidPart fallback after a round trip.
                If var._OIDPart <> -1 Then
                    line &= "[" & var._OIDPart & "]"
                End If
                lines.Add(line)

            Next

            'adds end of file
            lines.Add("end")
            Return lines.ToArray
        End Function

        ''' <summary>
        ''' Every line, "end" included, is followed by LF.
        ''' </summary>
        Public Sub Save(ByVal filePath As String)
            Dim lines() As String = GetLines()
            Dim strRes As String = ""
            For Each line As String In lines
                strRes &= line & vbLf
            Next
            System.IO.File.WriteAllText(filePath, strRes)
        End Sub

        Public Sub LoadFromFile(ByVal FilePath As String)
            Dim Lines() As String = System.IO.File.ReadAllLines(FilePath)
            SetFromLines(Lines)
        End Sub

        ''' <summary>
        ''' Same whole-submenu test as Board.ContainsSubmenu.
        ''' </summary>
        Public Function ContainsSubmenu(ByVal SubmenuName As String) As Boolean
            For Each v As TextFileVariable In _Variables
                If ("\" & v.Path & "\").Contains("\" & SubmenuName & "\") Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Returns the variables whose last submenu has this name; root variables have path "", so
        ''' an empty name returns them.
        ''' </summary>
        Public Function GetSubMenu(ByVal SubmenuName As String) As TextFileVariableCollection
            Dim varList As New TextFileVariableCollection
            For Each item As TextFileVariable In _Variables
                Dim Path() As String = item.Path.Split("\")
                If Path.Length > 0 AndAlso Path(Path.Length - 1) = SubmenuName Then
                    varList.Add(item)
                End If
            Next
            Return varList
        End Function

        ''' <summary>
        ''' The first line is the board name; variables are cleared, then lines are read until "end"
        ''' or the array ends. Any error in a line is replaced by an exception whose message is
        ''' "Error: " followed by that line.
        ''' </summary>
        Friend Sub SetFromLines(ByVal TextFileLines() As String)
            Me._BoardName = TextFileLines(0)
            Dim Path As String = ""

            Dim cnt As Integer = 1
            _Variables.Clear()
            While cnt < TextFileLines.Length
                Dim line As String = TextFileLines(cnt)
                If line = "end" Then Exit While
                Try
                    Dim NamePos, ValuePos As Integer
                    ' Keeps the first NamePos - 1 parts of the current path and appends the
                    ' header's name: with path "A\B", ">>C" gives "A\C", and ">A" gives "A"
                    ' whatever the path.
                    If Not line.Contains("=") Then 'submenu
                        NamePos = line.LastIndexOf(">") + 1
                        Dim submenuArray() As String = Path.Split("\")
                        Path = ""
                        For a As Integer = 0 To NamePos - 2
                            Path &= submenuArray(a) & "\"
                        Next
                        Path &= line.Substring(NamePos)
                    Else
                        Dim variableLevel As Integer = Path.Split("\").Length
                        ' Trims the path to the variable's depth. With path "A\B\C", the line
                        ' ">>X=..." has its last ">" before "=" at 1, so the difference is 2 and the
                        ' path becomes "A".
                        Dim difference As Integer = variableLevel - line.Split("=")(0).LastIndexOf(">")
                        Dim strValue As String
                        If difference > 0 Then
                            Dim pathArray() As String = Path.Split("\")
                            Path = pathArray(0)
                            For a As Integer = 1 To variableLevel - difference - 1
                                Path &= "\" & pathArray(a)
                            Next
                        End If

                        ' Exactly one ">" before "=" means a root variable.
                        If line.Split("=")(0).Split(">").Length = 2 Then Path = ""
                        Dim v As New TextFileVariable

                        ' NamePos is the first character after "=", where the type marker or the
                        ' range starts.
                        NamePos = line.IndexOf("=") + 1
                        ValuePos = line.IndexOf("$")
                        ' Without "$", or with a double quote after "=", the marker after "="
                        ' selects NetAddress ("@" or "^") or Text (a double quote). The value runs
                        ' up to the last "(". Any other marker leaves the default type 0,
                        ' NetAddress.
                        If ValuePos < 0 OrElse line.Substring(NamePos, 1) = """" Then
                            If line.Substring(NamePos, 1) = "@" OrElse line.Substring(NamePos, 1) = "^" Then
                                v._Type = Mainframe.Board.VariableType.NetAddress
                            ElseIf line.Substring(NamePos, 1) = """" Then
                                v._Type = Mainframe.Board.VariableType.Text
                            End If
                            NamePos += 1
                            ValuePos = line.LastIndexOf("(")
                            ' With ">Label="Room 1(R)" the value is "Room 1". This branch leaves
                            ' _TotalWidth at 0, so later CurrentValue writes are trimmed and not
                            ' padded.
                            v._CurrentValue = line.Substring(NamePos, ValuePos - NamePos)

                        Else
                            'if the variable has a its value, this is detected and read first
                            strValue = line.Substring(NamePos, ValuePos - NamePos)
                            If strValue.Contains("|") Then
                                v._Type = Mainframe.Board.VariableType.Discrete
                                v._DiscreteProperties = New TextFileVariable.DiscreteParameters
                                v._DiscreteProperties._ValuesList = strValue.Split("|")
                            ElseIf strValue.Contains(":") Then
                                v._Type = Mainframe.Board.VariableType.Continuous
                                v._ContinuousProperties = New TextFileVariable.ContinuousParameters
                                ' Parsed with en-US rules: "0:100:0.5" gives bottom 0, upper 100,
                                ' step 0.5 and, below, 1 decimal place.
                                v._ContinuousProperties._BottomValue = Convert.ToDecimal(strValue.Split(":")(0), New Globalization.CultureInfo("En-US"))
                                v._ContinuousProperties._UpperValue = Convert.ToDecimal(strValue.Split(":")(1), New Globalization.CultureInfo("En-US"))
                                v._ContinuousProperties._StepValue = Convert.ToDecimal(strValue.Split(":")(2), New Globalization.CultureInfo("En-US"))
                                v._ContinuousProperties.StringBottomValue = strValue.Split(":")(0)
                                v._ContinuousProperties.StringUpperValue = strValue.Split(":")(1)
                                Dim a() As String = strValue.Split(":")(2).Split("."c)
                                'If the step value is an integer a split tryies to divide it into two parts hence two items
                                'in the array are generated: the integer (Item(0)) and an empty string (Item(1))
                                'so to calculate if the step value is an integer it suffices to count the number of items 
                                'into the array resulting from a split "." - an integer will generate a 1 item array
                                If a.Length = 1 Then
                                    v._ContinuousProperties._DecimalPlaces = 0
                                Else
                                    v._ContinuousProperties._DecimalPlaces = a(1).Length
                                End If

                            End If
                            ' The current value lies between "$" and "&", padding kept: "$
                            ' 12.5&dB(RW)" gives " 12.5"; a line without "&" fails here.
                            NamePos = ValuePos + 1
                            ValuePos = line.IndexOf("&")
                            strValue = line.Substring(NamePos, ValuePos - NamePos)
                            v._CurrentValue = strValue
                            ' Type 0 here (neither "|" nor ":") gets width 15 unless the board
                            ' name contains "MFR/1"; every other variable is as wide as its value
                            ' as written, so " 12.5" gives 5.
                            If Not Me._BoardName.Contains("MFR/1") AndAlso v._Type = 0 Then
                                v._TotalWidth = 15
                            Else
                                v._TotalWidth = CType(strValue.Length, Byte)
                            End If

                            NamePos = ValuePos + 1
                            ValuePos = line.LastIndexOf("(")
                            ' The unit lies between "&" and the last "(", left "" when that span
                            ' is empty.
                            If NamePos < ValuePos Then v._Unit = line.Substring(NamePos, ValuePos - NamePos)
                        End If
                        ' Flags lie between the last "(" and the last ")"; a missing "W" means
                        ' read-only.
                        NamePos = line.LastIndexOf("(") + 1
                        ValuePos = line.LastIndexOf(")")
                        strValue = line.Substring(NamePos, ValuePos - NamePos)
                        If Not strValue.Contains("W") Then v._IsReadOnly = True
                        If strValue.Contains("H") Then v._IsHidden = True
                        If strValue.Contains("C") Then v._IsC = True
                        If strValue.Contains("S") Then v._IsS = True
                        If strValue.Contains("F") Then v._IsF = True
                        If line.Substring(ValuePos + 1).StartsWith("#") Then v._IsForPowerLoop = True

                        ' Without "[", NamePos is 0; the check against the last ")" also rejects a
                        ' "[" that appears before the flags.
                        NamePos = line.LastIndexOf("[") + 1
                        ValuePos = line.LastIndexOf("]")
                        ' "[n]" is optional and follows the flags. Without it, _OIDPart stays -1 and
                        ' GetOidPart falls back to index plus 3.
                        If ValuePos > NamePos AndAlso NamePos > line.LastIndexOf(")") Then v._OIDPart = CType(line.Substring(NamePos, ValuePos - NamePos), Integer)

                        ValuePos = line.IndexOf("=")
                        ' The name lies between the last ">" before "=" and the "=", so
                        ' ">>Level=..." gives "Level".
                        NamePos = line.Split("=")(0).LastIndexOf(">") + 1
                        v._Name = line.Substring(NamePos, ValuePos - NamePos)
                        ' The path is the one left after any trimming above, or "" for a root
                        ' variable.
                        v._Path = Path
                        _Variables.Add(v)
                    End If

                Catch ex As Exception
                    Throw New Exception("Error: " & line)
                End Try
                cnt += 1
            End While
        End Sub

        Public Class TextFileVariableCollection
            Inherits CollectionBase

            Public Sub New()

            End Sub

            Default Public ReadOnly Property Item(ByVal index As Integer) As TextFileVariable
                Get
                    Return DirectCast(InnerList(index), TextFileVariable)
                End Get
            End Property

            ''' <summary>
            ''' Same matching as MenuVariableCollection's string indexer: a backslash means
            ''' CompletePath, otherwise Name; first match or Nothing.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal NameOrPath As String) As TextFileVariable
                Get
                    For Each v As TextFileVariable In InnerList
                        If (Not NameOrPath.Contains("\") AndAlso v.Name = NameOrPath) OrElse _
                           (NameOrPath.Contains("\") AndAlso v.CompletePath = NameOrPath) Then
                            Return v
                        End If
                    Next
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return InnerList.Count
                End Get
            End Property

            ''' <summary>
            ''' Position of the first match by the same rule, or -1.
            ''' </summary>
            Public Function IndexOf(ByVal NameOrPath As String) As Integer
                For a As Integer = 0 To Count - 1
                    If (Not NameOrPath.Contains("\") AndAlso Me(a).Name = NameOrPath) OrElse _
                       (NameOrPath.Contains("\") AndAlso Me(a).CompletePath = NameOrPath) Then
                        Return a
                    End If
                Next
                Return -1
            End Function

            ''' <summary>
            ''' Numbers each variable by its position, so a parsed file gives 0, 1, 2 in file order;
            ''' GetOidPart falls back on this and Board.SetFromLines matches values by it.
            ''' </summary>
            Friend Sub Add(ByVal NewItem As TextFileVariable)
                NewItem._Index = InnerList.Count
                List.Add(NewItem)
            End Sub

        End Class
        ''' <summary>
        ''' Fields are Protected Friend so MenuVariable's reflection copy and the parser can reach
        ''' them directly.
        ''' </summary>
        Public Class TextFileVariable
            Protected Friend _Name As String = ""
            Protected Friend _Path As String = ""
            Protected Friend _Index As Integer
            Protected Friend _Type As TextFileVariableType
            Protected Friend _ContinuousProperties As ContinuousParameters
            Protected Friend _DiscreteProperties As DiscreteParameters
            Protected Friend _CurrentValue As String = ""
            Protected Friend _Unit As String = ""
            Protected Friend _IsReadOnly As Boolean = False
            Protected Friend _IsHidden As Boolean = False
            Protected Friend _IsForPowerLoop As Boolean = False
            Protected Friend _IsC As Boolean = False
            Protected Friend _IsS As Boolean
            Protected Friend _IsF As Boolean
            ''' <summary>
            ''' Width the CurrentValue setter pads to; 0 means no padding.
            ''' </summary>
            Protected Friend _TotalWidth As Byte
            ''' <summary>
            ''' -1 means the line had no "[n]".
            ''' </summary>
            Protected Friend _OIDPart As Integer = -1


            Public ReadOnly Property Name() As String
                Get
                    Return _Name
                End Get
            End Property

            Public ReadOnly Property Path() As String
                Get
                    Return _Path
                End Get
            End Property

            ''' <summary>
            ''' Path "A\B" and name "Level" give "A\B\Level"; a root variable gives just its name.
            ''' </summary>
            Public ReadOnly Property CompletePath() As String
                Get
                    If Not String.IsNullOrEmpty(_Path) Then
                        Return _Path & "\" & _Name
                    Else
                        Return _Name
                    End If
                End Get
            End Property

            Public ReadOnly Property Index() As Integer
                Get
                    Return _Index
                End Get
            End Property

            Public ReadOnly Property Type() As TextFileVariableType
                Get
                    Return _Type
                End Get
            End Property

            Public ReadOnly Property ContinuousProperties() As ContinuousParameters
                Get
                    Return _ContinuousProperties
                End Get
            End Property

            Public ReadOnly Property DiscreteProperties() As DiscreteParameters
                Get
                    Return _DiscreteProperties
                End Get
            End Property

            Public Property CurrentValue() As String
                Get
                    Return _CurrentValue
                End Get
                Set(value As String)
                    ' set only a normalized current value
                    Dim Val As String = value.Trim()
                    ' Width 6 turns " 3.5 " into "   3.5"; PadLeft never shortens, so a longer
                    ' value is kept whole.
                    _CurrentValue = Val.PadLeft(_TotalWidth)
                End Set
            End Property

            Public ReadOnly Property Unit() As String
                Get
                    Return _Unit
                End Get
            End Property

            Public ReadOnly Property IsReadOnly() As Boolean
                Get
                    Return _IsReadOnly
                End Get
            End Property

            Public ReadOnly Property IsHidden() As Boolean
                Get
                    Return _IsHidden
                End Get
            End Property

            Public ReadOnly Property TotalWidth() As Byte
                Get
                    Return _TotalWidth
                End Get
            End Property

            Public ReadOnly Property IsForPowerLoop() As Boolean
                Get
                    Return _IsForPowerLoop
                End Get
            End Property

            Public ReadOnly Property IsC() As Boolean
                Get
                    Return _IsC
                End Get
            End Property

            Public ReadOnly Property IsS() As Boolean
                Get
                    Return _IsS
                End Get
            End Property

            Public ReadOnly Property IsF() As Boolean
                Get
                    Return _IsF
                End Get
            End Property

            Public ReadOnly Property OIDPart() As Integer
                Get
                    Return _OIDPart
                End Get
            End Property

            ''' <summary>
            ''' A trimmed value ending in "!" is alarmed; a continuous value is alarmed outside
            ''' bottom to upper, so 105 with range 0 to 100 is, and a value that does not parse as a
            ''' number is not.
            ''' </summary>
            Public ReadOnly Property IsAlarmed() As Boolean
                Get
                    If _CurrentValue.Trim.EndsWith("!") Then
                        Return True

                    ElseIf _Type = MyClasses.Mainframe.Board.VariableType.Continuous Then
                        Dim val As Decimal
                        Try
                            val = Convert.ToDecimal(_CurrentValue.Trim, New Globalization.CultureInfo("En-US"))
                        Catch ex As Exception
                            Return False
                        End Try
                        Return (val < _ContinuousProperties._BottomValue OrElse val > _ContinuousProperties.UpperValue)

                    Else
                        Return False
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Same numbers as Board.VariableType, which the parser and GetLines compare against.
            ''' </summary>
            Public Enum TextFileVariableType As Byte
                NetAddress = &H0
                Continuous = &H1
                Discrete = &H2
                Text = &H3
            End Enum

            ''' <summary>
            ''' The string copies keep the bottom and upper exactly as the file wrote them, for
            ''' GetLines.
            ''' </summary>
            Public Class ContinuousParameters
                Friend _BottomValue As Decimal
                Friend _UpperValue As Decimal
                Friend _StepValue As Decimal
                Friend _DecimalPlaces As Integer
                Friend StringBottomValue As String
                Friend StringUpperValue As String

                Public ReadOnly Property BottomValue() As Decimal
                    Get
                        Return _BottomValue
                    End Get
                End Property

                Public ReadOnly Property UpperValue() As Decimal
                    Get
                        Return _UpperValue
                    End Get
                End Property

                Public ReadOnly Property StepValue() As Decimal
                    Get
                        Return _StepValue
                    End Get
                End Property

                Public ReadOnly Property DecimalPlaces() As Integer
                    Get
                        Return _DecimalPlaces
                    End Get
                End Property
            End Class

            ''' <summary>
            ''' Values in file order; MenuVariable.Set(Double) takes the width and decimals from the
            ''' first one.
            ''' </summary>
            Public Class DiscreteParameters
                Friend _ValuesList() As String

                Public ReadOnly Property ValuesList() As String()
                    Get
                        Return _ValuesList
                    End Get
                End Property
            End Class
        End Class

    End Class
End Class
