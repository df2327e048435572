' Stand-in for an MFR mainframe (a test double): the unit's state that every service shares,
' the board variables kept in the menu files under Root, the users and the shell.
Imports System.Globalization
Imports System.IO

Public Class UnitUser
    Public Password As String
    Public ReadOnlyUser As Boolean
End Class

''' <summary>
''' One variable line of a menu file; Value is the text between ValueStart and ValueEnd.
''' </summary>
Public Class MenuVar
    Public File As String
    Public Lines() As String
    Public LineIndex As Integer
    Public Name As String
    Public Path As String
    Public Tag As Integer = -1
    Public ValueStart As Integer
    Public ValueEnd As Integer
    Public IsReadOnly As Boolean
    ''' <summary>
    ''' Decimal places of a continuous variable's step; -1 for any other type.
    ''' </summary>
    Public Decimals As Integer = -1

    Public ReadOnly Property Value As String
        Get
            Return Lines(LineIndex).Substring(ValueStart, ValueEnd - ValueStart)
        End Get
    End Property
End Class

Public Module Unit
    Public Root As String
    Public ReadOnly Users As New Dictionary(Of String, UnitUser) From {{"root", New UnitUser With {.Password = "PASSWORD_PLACEHOLDER"}}}
    Public SnmpVersion As Integer = 1
    Private ReadOnly FileLock As New Object
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Maps a path of the unit ("/tmp/x" or "tmp/x") to the file under Root.
    ''' </summary>
    Public Function LocalPath(ByVal unitPath As String) As String
        Return IO.Path.Combine(Root, unitPath.TrimStart("/"c))
    End Function

    ''' <summary>
    ''' Board OID node: main 1, slot N is N+2, HpPSU 13, LpPSU 14.
    ''' </summary>
    Public Function MenuFile(ByVal boardNode As Integer) As String
        Dim name As String
        Select Case boardNode
            Case 1 : name = "ekmfr.txt"
            Case 2 To 11 : name = "slot" & (boardNode - 2) & ".txt"
            Case 13 : name = "hp_psu.txt"
            Case 14 : name = "lp_psu.txt"
            Case Else : Return Nothing
        End Select
        Return LocalPath("tmp/user_ram/menu/Current/" & name)
    End Function

    Private Function Depth(ByVal line As String) As Integer
        Return line.Length - line.TrimStart(">"c).Length
    End Function

    ''' <summary>
    ''' Parses the variable lines of a menu file; Nothing when the board has no file.
    ''' </summary>
    Public Function LoadVars(ByVal file As String) As List(Of MenuVar)
        If file Is Nothing OrElse Not IO.File.Exists(file) Then Return Nothing
        Dim lines() As String = IO.File.ReadAllText(file).Split(ControlChars.Lf)
        Dim result As New List(Of MenuVar)
        Dim submenus As New List(Of String)
        For i As Integer = 1 To lines.Length - 1
            Dim line As String = lines(i)
            If line = "end" Then Exit For
            If line.Length = 0 Then Continue For
            Dim d As Integer = Depth(line)
            Dim eq As Integer = line.IndexOf("="c)
            If eq < 0 Then
                If submenus.Count >= d Then submenus.RemoveRange(d - 1, submenus.Count - d + 1)
                submenus.Add(line.Substring(d))
                Continue For
            End If
            Dim v As New MenuVar With {.File = file, .Lines = lines, .LineIndex = i}
            v.Name = line.Substring(d, eq - d)
            v.Path = String.Join("/", submenus.Take(Math.Min(d - 1, submenus.Count)))
            Dim dollar As Integer = line.IndexOf("$"c)
            If dollar >= 0 Then
                Dim range() As String = line.Substring(eq + 1, dollar - eq - 1).Split(":"c)
                If range.Length = 3 Then v.Decimals = If(range(2).Contains("."), range(2).Length - range(2).IndexOf(".") - 1, 0)
                v.ValueStart = dollar + 1
                v.ValueEnd = line.IndexOf("&"c, dollar)
            Else
                v.ValueStart = eq + 2
                v.ValueEnd = line.IndexOf("("c)
            End If
            v.IsReadOnly = Not line.Substring(line.LastIndexOf("("c)).Contains("W")
            Dim tagStart As Integer = line.LastIndexOf("["c)
            If tagStart > v.ValueEnd Then v.Tag = CInt(line.Substring(tagStart + 1, line.LastIndexOf("]"c) - tagStart - 1))
            result.Add(v)
        Next
        Return result
    End Function

    ''' <summary>
    ''' True when the main board is not MFR/1 and its "Sw Rev" is 1.99 or later.
    ''' </summary>
    Public Function IsFrom199() As Boolean
        Dim main As String = MenuFile(1)
        If Not File.Exists(main) OrElse File.ReadAllText(main).Split(ControlChars.Lf)(0).Contains("MFR/1") Then Return False
        Dim swRev As MenuVar = LoadVars(main).FirstOrDefault(Function(v) v.Name = "Sw Rev")
        If swRev Is Nothing Then Return False
        Dim parts() As String = New String(swRev.Value.Where(Function(c) Char.IsDigit(c) OrElse c = "."c).ToArray()).Split("."c)
        Return CInt(parts(0)) > 1 OrElse (CInt(parts(0)) = 1 AndAlso parts.Length > 1 AndAlso CInt(parts(1)) >= 99)
    End Function

    ''' <summary>
    ''' A variable's node is its [n] tag from firmware 1.99 on, else its index plus 3. Node 1 is
    ''' the board's name line, read-only.
    ''' </summary>
    Public Function FindByNode(ByVal boardNode As Integer, ByVal varNode As Integer) As MenuVar
        SyncLock FileLock
            Dim vars As List(Of MenuVar) = LoadVars(MenuFile(boardNode))
            If vars Is Nothing Then Return Nothing
            If varNode = 1 Then
                Dim lines() As String = File.ReadAllText(MenuFile(boardNode)).Split(ControlChars.Lf)
                Return New MenuVar With {.Lines = lines, .Name = lines(0), .ValueEnd = lines(0).Length, .IsReadOnly = True}
            End If
            Dim tags As Boolean = IsFrom199()
            For i As Integer = 0 To vars.Count - 1
                If If(tags AndAlso vars(i).Tag <> -1, vars(i).Tag, i + 3) = varNode Then Return vars(i)
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' EMP path: "Main/Sub/Name" or "SlotN/Sub/Name", N the board location (PSUs 11 and 12).
    ''' </summary>
    Public Function FindByPath(ByVal empPath As String) As MenuVar
        Dim parts() As String = empPath.Split("/"c)
        Dim boardNode As Integer = If(parts(0) = "Main", 1, CInt(parts(0).Substring(4)) + 2)
        Dim path As String = String.Join("/", parts.Skip(1).Take(parts.Length - 2))
        SyncLock FileLock
            Dim vars As List(Of MenuVar) = LoadVars(MenuFile(boardNode))
            If vars Is Nothing Then Return Nothing
            Return vars.FirstOrDefault(Function(v) v.Path = path AndAlso v.Name = parts(parts.Length - 1))
        End SyncLock
    End Function

    ''' <summary>
    ''' Rewrites the value in the menu file. A continuous value is written with its step's decimal
    ''' places, and a value of a ranged variable keeps the width it had. Read-only ones refuse.
    ''' </summary>
    Public Sub WriteValue(ByVal v As MenuVar, ByVal value As String)
        If v.IsReadOnly Then Throw New InvalidOperationException("read-only variable")
        Dim number As Decimal
        If v.Decimals >= 0 AndAlso Decimal.TryParse(value.Trim, NumberStyles.Float, Invariant, number) Then
            value = number.ToString("F" & v.Decimals, Invariant)
        End If
        If v.Lines(v.LineIndex).Contains("$") Then value = value.Trim.PadLeft(v.ValueEnd - v.ValueStart)
        SyncLock FileLock
            v.Lines(v.LineIndex) = v.Lines(v.LineIndex).Substring(0, v.ValueStart) & value & v.Lines(v.LineIndex).Substring(v.ValueEnd)
            File.WriteAllText(v.File, String.Join(ControlChars.Lf, v.Lines))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a command line with /bin/sh -c in Root; answers its output and error text.
    ''' </summary>
    Public Function RunShell(ByVal command As String) As String
        Dim info As New ProcessStartInfo("/bin/sh") With {.WorkingDirectory = Root, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.ArgumentList.Add("-c")
        info.ArgumentList.Add(command)
        Using p As Process = Process.Start(info)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output & errors.Result
        End Using
    End Function
End Module
