Public Class ProductLevelTests
    Implements IDisposable
    Private ReadOnly Db As New Database

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

    <Fact>
    Public Sub GetProductLevelListsTheShopsInOrder()
        Db.Exec("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder, IsShop, IsInv, Deleted) VALUES " &
                "(1, 'Head office', 0, 1, 1, 0), (2, 'North', 2, 1, 0, 0), (3, 'South', 1, 1, 0, 0), (4, 'Closed', 3, 1, 0, 1), (5, 'Store', 4, 0, 1, 0)")
        Dim dt As DataTable = Db.Cost.GetProductLevel(-999, Db.Cnn)
        Assert.Equal({3, 2}, dt.AsEnumerable().Select(Function(r) CInt(r("ProductLevelID"))))
    End Sub
End Class
