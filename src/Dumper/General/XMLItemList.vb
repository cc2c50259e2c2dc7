Namespace Dumper.General
Public Class XMLItemList
    Private sb As New Text.StringBuilder
    Public Sub New()
        sb.Append("<items>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Wraps the escaped text in double quotes (Chr(34)) as the id attribute, so a&amp;b becomes
    ''' &lt;item id="a&amp;amp;b"&gt;&lt;/item&gt;.
    ''' </summary>
    Public Sub AddItem(ByVal Item As String)
        sb.AppendFormat("<item id={0}{1}{0}></item>{2}", Chr(34), Security.SecurityElement.Escape(Item), vbCrLf)
    End Sub

    ''' <summary>
    ''' The closing tag is added to the returned string only, so AddItem still works after ToString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return sb.ToString & "</items>" & vbCrLf
    End Function


End Class
End Namespace
