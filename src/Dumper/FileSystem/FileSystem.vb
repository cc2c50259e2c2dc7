' Appends text to an output file and rolls over to numbered files once a size limit is reached.
' WriteToFile picks the current file name from the shared FileCount. It asks CheckFileSize how
' large the file would be after the write, then either appends to that file or increments
' FileCount and writes to the next numbered file. All counters and limits are shared fields, so
' every call in the process advances the same sequence of files.
Option Explicit On
Namespace Dumper.FileSystem
Public Class FileSystem

#Region "Variable Definitions"
    Public Shared m_encodingType As System.Text.Encoding = System.Text.Encoding.Default
    ''' <summary>
    ''' A value of 0 means the unnumbered base file; a value of n means the file with the suffix
    ''' from General.Utils.Zero10(n).
    ''' </summary>
    Public Shared FileCount As Long
    ''' <summary>
    ''' Compared with sizes measured in units of 1,024,000 bytes, so it must be set in those units
    ''' before the first write.
    ''' </summary>
    Public Shared MAX_FILE_SIZE As Long
    Public Shared gFileSize As Long
#End Region

#Region "Actual File Writing Code"
    ''' <summary>
    ''' WriteToFile
    ''' </summary>
    Public Shared Function WriteToFile(ByVal filePath As String, ByVal strText As String, Optional ByVal fileExtension As String = ".sql") As Boolean
        Dim fileSize As Double
        Dim strFilename As String
        If FileCount > 0 Then
            strFilename = String.Concat(filePath, ".", General.Utils.Zero10(FileCount))
        Else
            strFilename = filePath
        End If

        ' Example: an existing 1,000,000-byte file plus a 24,000-character text gives 1,024,000 /
        ' 1,024,000 = 1.0. The text length counts characters, not encoded bytes.
        fileSize = CheckFileSize(strFilename & fileExtension, strText.Length)

        ' When the limit is reached, the text goes to the next numbered file, and FileCount stays
        ' advanced for later calls.
        If fileSize >= MAX_FILE_SIZE Then
            FileCount += 1
            strFilename = String.Concat(filePath, ".", General.Utils.Zero10(FileCount))
            strFilename = String.Concat(strFilename, fileExtension)
            Try
                If IO.File.Exists(strFilename) Then
                    IO.File.AppendAllText(strFilename, strText, m_encodingType)
                Else
                    IO.File.WriteAllText(strFilename, strText, m_encodingType)
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            strFilename = String.Concat(strFilename, fileExtension)
            Try
                If IO.File.Exists(strFilename) Then
                    IO.File.AppendAllText(strFilename, strText, m_encodingType)
                Else
                    IO.File.WriteAllText(strFilename, strText, m_encodingType)
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function
#End Region

    Private Shared Function CheckFileSize(ByVal filename As String, ByVal nextMsgLen As Long) As Double
        Try
            ' FileLen throws when the file does not exist, and the catch then makes the result 0.
            gFileSize = FileLen(filename) + nextMsgLen
            CheckFileSize = gFileSize
            If CheckFileSize > 0 Then CheckFileSize /= 1024000

        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Converts a length to the same 1,024,000-byte units that CheckFileSize uses, without reading
    ''' any file.
    ''' </summary>
    Private Shared Function CheckSize(ByVal nextMsgLen As Double) As Double
        Try
            CheckSize = nextMsgLen
            If CheckSize > 0 Then CheckSize /= 1024000

        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
End Namespace
