' Links each parsed menu variable to the live unit. MenuVariableCollection holds a board's
' variables and finds them by name, complete path, position or OID part, while MenuVariable takes
' over every field of a parsed TextFileVariable and records its owning board. Get and Set use the
' mainframe's EMP client when UseEmp is set, addressing the variable by its board location plus
' its path with slashes; otherwise they go through the Compatibility SNMP interface with the
' board's slot node and the variable's OID part. The firmware revision from SwRev decides how OID
' parts are numbered and whether SNMP values travel as scaled integers or as text.
Imports MyClasses.CommunicationProtocols

Partial Public Class Mainframe
    Partial Public Class Board
        Public Class MenuVariableCollection
            Inherits CollectionBase

            Public Sub New()
                'this constructor is automatically invoked when a new MenuVariableCollection()
            End Sub


            Default Public ReadOnly Property Item(ByVal index As Integer) As MenuVariable
                Get
                    Return DirectCast(List(index), MenuVariable)
                End Get
            End Property


            ''' <summary>
            ''' A name without a backslash is matched against Name, one with a backslash against
            ''' CompletePath: "Output\Level" finds Level only under submenu Output, while "Level"
            ''' returns the first variable of that name in any submenu. Null or empty input returns
            ''' Nothing.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal NameOrPath As String) As MenuVariable
                Get
                    If String.IsNullOrEmpty(NameOrPath) Then
                        Return Nothing
                    End If

                    ' If enumerating List throws, the empty Catch swallows it and the Do loop
                    ' scans again from the first item; Exit Do is reached only after a full scan
                    ' finds no match, which then returns Nothing.
                    Do
                        Try
                            For Each v As MenuVariable In List
                                If (Not NameOrPath.Contains("\") AndAlso v.Name = NameOrPath) OrElse _
                                   (NameOrPath.Contains("\") AndAlso v.CompletePath = NameOrPath) Then
                                    Return v
                                End If
                            Next
                            Exit Do
                        Catch ex As Exception

                        End Try
                    Loop
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return List.Count
                End Get
            End Property

            ''' <summary>
            ''' Same matching rule as the string indexer, returning the position of the first match
            ''' or -1; there is no empty check here, so the argument must not be Nothing.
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
            ''' Compares with GetOidPart, which depends on the unit's firmware revision, so the part
            ''' a variable answers to can differ between units; returns the first match or Nothing.
            ''' Mainframe.GetVarByOid resolves incoming OIDs through this.
            ''' </summary>
            Public Function GetItemByOIDPart(ByVal OIDPart As Integer) As MenuVariable
                For Each v As MenuVariable In List
                    If v.GetOidPart = OIDPart Then
                        Return v
                    End If
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Unlike TextFileVariableCollection.Add, this does not renumber _Index, so each
            ''' variable keeps the index it had in the parsed text file, which GetOidPart uses for
            ''' its fallback.
            ''' </summary>
            Public Sub Add(ByVal NewItem As MenuVariable)
                List.Add(NewItem)
            End Sub

        End Class

        Public Class MenuVariable
            Inherits TextFile.TextFileVariable

            ''' <summary>
            ''' Set once by the constructor; every Get and Set reaches the mainframe, and through it
            ''' EMP or SNMP, via this board.
            ''' </summary>
            Protected Friend _ParentBoard As Board

            ''' <summary>
            ''' Copies every non-public instance field declared on TextFileVariable from var by
            ''' reflection, so name, path, index, type, value, width, flags and OID part all carry
            ''' over; the ContinuousParameters and DiscreteParameters objects are shared by
            ''' reference with var. A field added to TextFileVariable is copied without changing
            ''' this constructor.
            ''' </summary>
            Protected Friend Sub New(ByVal owner As Board, ByVal var As TextFile.TextFileVariable)
                _ParentBoard = owner
                Dim fields() As System.Reflection.FieldInfo = GetType(TextFile.TextFileVariable).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                For Each fi As System.Reflection.FieldInfo In fields
                    fi.SetValue(Me, fi.GetValue(var))
                Next
            End Sub

            Public ReadOnly Property ParentBoard() As Board
                Get
                    Return _ParentBoard
                End Get
            End Property

            ''' <summary>
            ''' Same layout as SnmpInterface.GetOid: a board on SNMP node 2 with OID part 7 gives
            ''' "1.3.6.1.4.1.19222.1.2.7", which Mainframe.GetVarByOid can parse back.
            ''' </summary>
            Public ReadOnly Property OID() As String
                Get
                    Return "1.3.6.1.4.1.19222.1." & _ParentBoard.SlotOidNode & "." & GetOidPart()
                End Get
            End Property

            ''' <summary>
            ''' Retrieve variable current value
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function [Get](Optional ByVal Retry As Boolean = True) As String
                ' Stays "" when the SNMP reply is neither OctetString nor Integer, and that empty
                ' value is still stored in CurrentValue.
                Dim value As String = ""

                If Me._ParentBoard.ParentMainframe.UseEmp Then
                    Dim location As String
                    ' EMP names boards by location: "Main" for the main board, otherwise "Slot"
                    ' and the numeric location, so slot 3 with complete path "Output\Level"
                    ' becomes "Slot3/Output/Level".
                    If _ParentBoard.Location = BoardLocation.Main Then
                        location = "Main"
                    Else
                        location = "Slot" & _ParentBoard.Location
                    End If

                    ' The 2000 ms timeout goes to the EMP client; only the returned Value is kept.
                    value = _ParentBoard.ParentMainframe.EmpClient.GetVarValue(location & "/" & CompletePath.Replace("\", "/"), 2000).Value

                Else
                    ' Retry is handed to SnmpInterface.Get as its retry-on-fault flag.
                    Dim valueSnmp As SnmpManager.Manager.SnmpVariable = _ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.[Get](_ParentBoard._SlotOidNode, GetOidPart(), Retry)
                    If valueSnmp.ValueType = SnmpManager.Manager.SnmpValueType.OctetString Then
                        value = CType(valueSnmp.Value, String)

                    ElseIf valueSnmp.ValueType = SnmpManager.Manager.SnmpValueType.Integer Then
                        ' Integer replies carry the value scaled by 10^DecimalPlaces, so it is
                        ' divided back and written with en-US formatting to get a dot separator:
                        ' 1234 with 2 decimal places becomes "12.34".
                        value = Convert.ToString(valueSnmp.Value / 10 ^ Me._ContinuousProperties.DecimalPlaces, New Globalization.CultureInfo("En-US"))
                    End If
                End If

                ' The CurrentValue setter trims and left-pads to TotalWidth, so the stored text
                ' can carry leading spaces the returned value lacks: "12.34" with width 7 is
                ' stored as "  12.34".
                CurrentValue = value
                Return value
            End Function

            ''' <summary>
            ''' Set variable current value
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <remarks></remarks>
            Public Overloads Sub [Set](ByVal Value As String, Optional ByVal Verify As Boolean = True)

                ' Three routes: EMP takes the text as given; SNMP on firmware 1.99 or later takes
                ' continuous variables as an integer; everything else goes over SNMP as an OCTET
                ' STRING.
                If Me._ParentBoard.ParentMainframe.UseEmp Then
                    Dim location As String
                    If _ParentBoard.Location = BoardLocation.Main Then
                        location = "Main"
                    Else
                        location = "Slot" & _ParentBoard.Location
                    End If
                    _ParentBoard.ParentMainframe.EmpClient.SetVarValue(location & "/" & CompletePath.Replace("\", "/"), Value, 2000)

                ElseIf Not _ParentBoard._ParentMainframe.SwRev.IsEmpty AndAlso _ParentBoard._ParentMainframe.SwRev.IsGreaterOrEqualsTo("1.99") AndAlso _
                       Me._Type = TextFile.TextFileVariable.TextFileVariableType.Continuous Then
                    ' Here the text must already be the scaled whole number, parsed with en-US
                    ' rules after trimming: for a variable with 1 decimal place, 12.5 is sent as
                    ' "125", and "12.5" is refused with the exception below.
                    Dim valueInt As Integer
                    Try
                        valueInt = Integer.Parse(Value.Trim, New Globalization.CultureInfo("En-US"))
                    Catch ex As Exception
                        Throw New Exception("trying to set INTEGER field with an OCTET STRING value.")
                    End Try

                    _ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.[Set](_ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.Manager, _ParentBoard._SlotOidNode, GetOidPart(), _
                                             valueInt, Verify)

                Else
                    ' Text is sent unchanged, so padding and decimals must already match what the
                    ' unit expects; Set(Double) builds such text for older firmware.
                    _ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.[Set](_ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.Manager, _ParentBoard._SlotOidNode, GetOidPart(), _
                                             Value, Verify)
                End If
            End Sub

            ''' <summary>
            ''' Numeric counterpart of Set(String): EMP takes the value as Single, firmware 1.99 or
            ''' later gets a scaled integer, older firmware gets fixed-width text.
            ''' </summary>
            Public Overloads Sub [Set](ByVal Value As Double, Optional ByVal Verify As Boolean = True)
                If Me._ParentBoard.ParentMainframe.UseEmp Then
                    Dim location As String
                    If _ParentBoard.Location = BoardLocation.Main Then
                        location = "Main"
                    Else
                        location = "Slot" & _ParentBoard.Location
                    End If

                    _ParentBoard.ParentMainframe.EmpClient.SetVarValue(location & "/" & CompletePath.Replace("\", "/"), CType(Value, Single), 2000)

                ElseIf Not _ParentBoard._ParentMainframe.SwRev.IsEmpty AndAlso _ParentBoard._ParentMainframe.SwRev.IsGreaterOrEqualsTo("1.99") Then
                    ' Decimal places come from the first discrete value's digits after the dot
                    ' ("0.50|1.00" gives 2) or from DecimalPlaces; a first discrete value without
                    ' a dot leaves 0.
                    Dim Decimals As Integer
                    If Me._DiscreteProperties IsNot Nothing Then
                        If Me._DiscreteProperties.ValuesList(0).IndexOf(".") > -1 Then
                            Decimals = Me._DiscreteProperties.ValuesList(0).Length - Me._DiscreteProperties.ValuesList(0).IndexOf(".") - 1
                        End If
                    ElseIf Me._ContinuousProperties IsNot Nothing Then
                        Decimals = Me._ContinuousProperties.DecimalPlaces
                    End If
                    ' CType rounds to the nearest integer with halves going to even, so 3.14 with
                    ' 2 places is sent as 314.
                    Dim valueInt As Integer = CType(Value * (10 ^ Decimals), Integer)
                    _ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.[Set](_ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.Manager, _ParentBoard._SlotOidNode, GetOidPart(), _
                                             valueInt, Verify)

                Else
                    ' Older firmware expects text as wide as the variable: the width is the first
                    ' discrete value's length or TotalWidth, and the decimals are found as above.
                    Dim Length As Integer
                    If Me._DiscreteProperties IsNot Nothing Then
                        Length = Me._DiscreteProperties.ValuesList(0).Length
                    ElseIf Me._ContinuousProperties IsNot Nothing Then
                        Length = Me._TotalWidth
                    End If

                    Dim Decimals As Integer
                    If Me._DiscreteProperties IsNot Nothing Then
                        If Me._DiscreteProperties.ValuesList(0).IndexOf(".") > -1 Then
                            Decimals = Me._DiscreteProperties.ValuesList(0).Length - Me._DiscreteProperties.ValuesList(0).IndexOf(".") - 1
                        End If
                    ElseIf Me._ContinuousProperties IsNot Nothing Then
                        Decimals = Me._ContinuousProperties.DecimalPlaces
                    End If
                    ' Value 3.5 with 2 places and width 7 becomes "   3.50"; the comma replace
                    ' keeps a dot separator under cultures that format with a comma.
                    Dim valueStr As String = Format(Value, "0." & New String("0", Decimals)).Replace(",", ".").PadLeft(Length)
                    _ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.[Set](_ParentBoard.ParentMainframe.Mfr2Compatibility.SNMP.Manager, _ParentBoard._SlotOidNode, GetOidPart(), _
                                             valueStr, Verify)
                End If
            End Sub

            ''' <summary>
            ''' Firmware below 1.99, or a variable without "[n]" in its text file line, uses the
            ''' position-based number _Index + 3, so the variable at index 4 is part 7; otherwise
            ''' the explicit OID part is used.
            ''' </summary>
            Protected Friend Function GetOidPart() As Integer
                If _ParentBoard._ParentMainframe.SwRev.IsLowerThen("1.99") OrElse Me._OIDPart = -1 Then
                    Return _Index + 3
                Else
                    Return Me._OIDPart
                End If
            End Function

        End Class

    End Class
End Class
