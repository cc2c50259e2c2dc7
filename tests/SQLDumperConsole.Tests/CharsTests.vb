Imports SQLDumperConsole.Dumper.General
Imports Xunit

Public Class CharsTests

    <Fact>
    Public Sub HasSpecialCharsAcceptsOnlyLettersDigitsAndUnderscores()
        ' Digits and underscores count as plain characters, while a space or a hyphen, as in the
        ' next two cases, makes the name special.
        Assert.False(Chars.HasSpecialChars("Order_Id2"))
        Assert.True(Chars.HasSpecialChars("Order Id"))
        Assert.True(Chars.HasSpecialChars("Price-EUR"))
    End Sub

    <Fact>
    Public Sub FilterTblNameBracketsOnlyPartsThatNeedIt()
        Assert.Equal("dbo.Customers", Chars.FilterTblName("dbo.Customers", False))
        ' Each dot-separated part is bracketed only when it needs it, so the schema stays bare
        ' while the spaced table name gets brackets.
        Assert.Equal("dbo.[Order Details]", Chars.FilterTblName("dbo.Order Details", False))
        ' Input that is already bracketed keeps its brackets, and a dot inside brackets does not
        ' split the name.
        Assert.Equal("[dbo].[a.b]", Chars.FilterTblName("[dbo].[a.b]", False))
        ' A closing bracket inside a name is doubled, as T-SQL quoted identifiers require.
        Assert.Equal("dbo.[x]]y]", Chars.FilterTblName("dbo.x]y", False))
        Dim bigName As String = Chars.FilterTblName("dbo.Order Details", False)
        ' Feeding a result back in must not add a second layer of brackets.
        Assert.Equal(bigName, Chars.FilterTblName(bigName, False))
    End Sub

    <Fact>
    Public Sub FilterOwnerGivesTheBareName()
        Assert.Equal("Customers", Chars.FilterOwner("dbo.Customers"))
        ' The owner prefix and the brackets both go.
        Assert.Equal("Order Details", Chars.FilterOwner("[dbo].[Order Details]"))
        Assert.Equal("Customers", Chars.FilterOwner("Customers"))
    End Sub

End Class
