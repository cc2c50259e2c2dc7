Option Explicit On
Option Strict On
Imports System.Text
Namespace Dumper.General
Public Class Utils

    ''' <summary>
    ''' Builds "0x" followed by two uppercase hex digits per byte, so {&amp;H0A, &amp;HFF} gives
    ''' "0x0AFF" and an empty array gives just "0x"; a Nothing array throws on Length.
    ''' </summary>
    Public Shared Function BinaryToHex(ByVal Binary() As Byte) As String
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("0x")
        For i As Integer = 0 To Binary.Length - 1
            sb.Append(Binary(i).ToString("X2"))
            ' DoEvents after every byte lets the Windows Forms message loop run during long
            ' conversions, so callers must tolerate UI events firing while this runs.
            System.Windows.Forms.Application.DoEvents()
        Next
        Return sb.ToString()
    End Function

    Public Shared Function ElapsedTime(ByVal StartTime As DateTime, ByVal EndTime As DateTime) As String
        ' Subtracting ticks yields the duration as a DateTime counted from year 1; an EndTime
        ' earlier than StartTime gives negative ticks and the DateTime constructor throws.
        Dim X As DateTime = New DateTime(EndTime.Ticks - StartTime.Ticks)
        ' Whole hours from the ticks, so a duration of a day or more keeps its days.
        Return Zero10(X.Ticks \ TimeSpan.TicksPerHour) & ":" & Zero10(X.Minute) & ":" & Zero10(X.Second)
    End Function

    ''' <summary>
    ''' Returns hh:mm:ss by repeated division of the total seconds: 3725 seconds gives 62 minutes
    ''' and 5 seconds, then 1 hour and 2 minutes, so "01:02:05".
    ''' </summary>
    Public Shared Function CalculateTime(ByVal inicio As Date, ByVal Fim As Date) As String
        'exibir o tempo total decorrido
        Dim hora, min, seg As Long

        Dim DateDif As DateTime = New DateTime(Fim.Ticks - inicio.Ticks)

        With DateDif
            seg = .Ticks \ TimeSpan.TicksPerSecond

            If seg >= 60 Then
                min = seg \ 60
                seg = seg Mod 60

                If min >= 60 Then
                    hora = min \ 60
                    min = min Mod 60
                    ' Strings.Right on "00" & n keeps the last two characters, which zero-pads
                    ' single digits.
                    Return Strings.Right("00" & hora, 2) & ":" & Strings.Right("00" & min, 2) & ":" & Strings.Right("00" & seg, 2)
                Else : Return "00:" & Strings.Right("00" & min, 2) & ":" & Strings.Right("00" & seg, 2)
                End If

            Else : Return "00:00:" & Strings.Right("00" & seg, 2)

            End If

        End With


    End Function

    ''' <summary>
    ''' Builds yyyy-MM-dd HH:mm:ss.fff text from numeric fields, independent of culture settings;
    ''' any exception turns into the literal text "NULL".
    ''' </summary>
    Public Shared Function Format_Date(ByVal d_date As Date) As String
        Try
            ' A TimeSpan of the full tick count has Hours, Minutes, Seconds and Milliseconds equal
            ' to the time of day, because whole days go into its Days part.
            Dim f As TimeSpan = New TimeSpan(d_date.Ticks)
            Return CStr(d_date.Year) & "-" & Zero10(d_date.Month) & "-" & Zero10(d_date.Day) & " " & Zero10(f.Hours) & ":" & Zero10(f.Minutes) & ":" & Zero10(f.Seconds) & "." & Zero100(f.Milliseconds)
        Catch ex As Exception
            Return "NULL"
        End Try

    End Function

    ''' <summary>
    ''' Pads the magnitude and then prefixes the sign, so -5 with size 2 gives "-05"; longer values
    ''' are not cut, so 123 with size 2 stays "123". Math.Abs throws OverflowException for the
    ''' type's minimum value.
    ''' </summary>
    Public Shared Function ZeroPadding(ByVal value As Integer, ByVal size As Integer) As String
        Dim valuelongString As String = System.Math.Abs(value).ToString.PadLeft(size, "0"c)
        If System.Math.Sign(value) < 0 Then
            valuelongString = "-" + valuelongString
        End If
        Return valuelongString
    End Function

    Public Shared Function ZeroPadding(ByVal value As Long, ByVal size As Integer) As String
        Dim valuelongString As String = System.Math.Abs(value).ToString.PadLeft(size, "0"c)
        If System.Math.Sign(value) < 0 Then
            valuelongString = "-" + valuelongString
        End If
        Return valuelongString
    End Function

    Public Shared Function Zero10(ByVal value As Long) As String
        Return ZeroPadding(value, 2)
    End Function

    Public Shared Function Zero10(ByVal value As Integer) As String
        Return ZeroPadding(value, 2)
    End Function

    ''' <summary>
    ''' Three digits, as used for milliseconds: 7 becomes "007".
    ''' </summary>
    Public Shared Function Zero100(ByVal value As Integer) As String
        Return ZeroPadding(value, 3)
    End Function

    ''' <summary>
    ''' Returns DefaultValue for anything IsNumeric rejects; CInt rounds halves to even, so "2.5"
    ''' gives 2, and numbers outside the Integer range throw.
    ''' </summary>
    Public Shared Function FormatInt(ByVal i As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        If IsNumeric(i) Then
            Return CInt(i)
        Else
            Return DefaultValue
        End If
    End Function
    Public Shared Function FormatString(ByVal sStr As Object, Optional ByVal DefaultValue As String = "") As String
        ' Only DBNull maps to DefaultValue, so a database null field reads as empty text by
        ' default.
        If IsDBNull(sStr) Then
            Return DefaultValue
        Else
            Return CStr(sStr)
        End If
    End Function

    ''' <summary>
    ''' Reads the 24-hour clock fields, so 3:07:09 PM gives "15:07:09".
    ''' </summary>
    Public Shared Function FormatTime(ByVal ddate As Date) As String
        Return Zero10(ddate.Hour) & ":" & Zero10(ddate.Minute) & ":" & Zero10(ddate.Second)

    End Function

End Class

End Namespace
