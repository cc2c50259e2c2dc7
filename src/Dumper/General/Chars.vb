Namespace Dumper.General
''' <summary>
''' Writes table, owner and column names the way T-SQL takes them.
''' </summary>
Public Class Chars

    ''' <summary>
    ''' True when the name holds a character other than a letter, a digit or an underscore, so
    ''' T-SQL needs it in brackets.
    ''' </summary>
    Public Shared Function HasSpecialChars(ByVal name As String) As Boolean
        For Each c As Char In name
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' "owner.name" with each part in brackets only where HasSpecialChars says so; a part already
    ''' in brackets stays as it is. Callers pass False as the flag, which is not read.
    ''' </summary>
    Public Shared Function FilterTblName(ByVal name As String, ByVal Bracketed As Boolean) As String
        Dim parts As List(Of String) = SplitName(name)
        For i As Integer = 0 To parts.Count - 1
            If Not parts(i).StartsWith("[") AndAlso HasSpecialChars(parts(i)) Then
                parts(i) = "[" & parts(i).Replace("]", "]]") & "]"
            End If
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' The table's name as the console shows it: "owner.name". Callers pass False as the flag,
    ''' which is not read.
    ''' </summary>
    Public Shared Function FilterTblNameType(ByVal owner As String, ByVal name As String, ByVal Bracketed As Boolean) As String
        Return owner & "." & name
    End Function

    ''' <summary>
    ''' The bare name of "dbo.Customers" or "[dbo].[Order Details]": Customers, Order Details.
    ''' </summary>
    Public Shared Function FilterOwner(ByVal value As String) As String
        Dim parts As List(Of String) = SplitName(value.Trim)
        Dim name As String = parts(parts.Count - 1)
        If name.StartsWith("[") AndAlso name.EndsWith("]") Then
            name = name.Substring(1, name.Length - 2).Replace("]]", "]")
        End If
        Return name
    End Function

    ''' <summary>
    ''' Splits at each dot outside brackets: "[a.b].c" gives "[a.b]" and "c".
    ''' </summary>
    Private Shared Function SplitName(ByVal name As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim part As New Text.StringBuilder
        Dim inBrackets As Boolean = False
        For Each c As Char In name
            If c = "["c AndAlso part.Length = 0 Then
                inBrackets = True
            ElseIf c = "]"c Then
                inBrackets = Not inBrackets
            ElseIf c = "."c AndAlso Not inBrackets Then
                parts.Add(part.ToString)
                part.Clear()
                Continue For
            End If
            part.Append(c)
        Next
        parts.Add(part.ToString)
        Return parts
    End Function

End Class
End Namespace
