Public Class Smoke
    <Fact>
    Public Sub Builds()
        Dim shop As New BOM()
        Assert.Equal("WILLARD FACTION", shop.StockMenu.MenuItems(0).Text)
    End Sub
End Class
