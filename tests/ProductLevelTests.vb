''' <summary>
''' Tests the lists of shops and inventories (product levels) along with the group and department
''' pick lists. The constructor seeds these levels: a head office (ID 1, shop and inventory, order
''' 0), two shops ordered South before North, a deleted level and an inventory-only store. This
''' setup lets each special first argument of GetProductLevel be told apart by the IDs it returns,
''' which come in ProductLevelOrder.
''' </summary>
Public Class ProductLevelTests
    Inherits DatabaseTest

    Public Sub New()
        Db.Exec("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder, IsShop, IsInv, Deleted) VALUES " &
                "(1, 'Head office', 0, 1, 1, 0), (2, 'North', 2, 1, 0, 0), (3, 'South', 1, 1, 0, 0), (4, 'Closed', 3, 1, 1, 1), (5, 'Store', 4, 0, 1, 0)")
    End Sub

    <Fact>
    Public Sub GetProductLevelGivesEachSpecialListAndOneLevel()
        ' 0 gives shops and inventories without the head office, and -1 adds the head office. -99
        ' gives inventories, -999 gives shops without the head office and -9999 gives shops with
        ' it. A positive ID gives that one level, and a deleted level gives nothing.
        Assert.Equal({"3", "2", "5"}, Database.Col(Db.Cost.GetProductLevel(0, Db.Cnn), "ProductLevelID"))
        Assert.Equal({"1", "3", "2", "5"}, Database.Col(Db.Cost.GetProductLevel(-1, Db.Cnn), "ProductLevelID"))
        Assert.Equal({"1", "5"}, Database.Col(Db.Cost.GetProductLevel(-99, Db.Cnn), "ProductLevelID"))
        Assert.Equal({"3", "2"}, Database.Col(Db.Cost.GetProductLevel(-999, Db.Cnn), "ProductLevelID"))
        Assert.Equal({"1", "3", "2"}, Database.Col(Db.Cost.GetProductLevel(-9999, Db.Cnn), "ProductLevelID"))
        Assert.Equal({"North"}, Database.Col(Db.Cost.GetProductLevel(2, Db.Cnn), "ProductLevelName"))
        Assert.Empty(Db.Cost.GetProductLevel(4, Db.Cnn).Rows)
    End Sub

    <Fact>
    Public Sub GetProductLevelAccessGivesRoleOneEverythingAndOtherRolesTheirLinks()
        Db.Exec("INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, ProductLevelOrder, IsShop, IsInv) VALUES (6, 'Depot', 5, 0, 1)",
                "INSERT INTO StaffAccess (StaffRoleID, ProductLevelID) VALUES (2, 2), (2, 4), (3, 3)",
                "INSERT INTO StaffRoleAccessInventory (StaffRoleID, ProductLevelID) VALUES (2, 6), (3, 5)")
        ' For role 1, 0 lists the shops without the head office, and -99 lists the inventories
        ' Store and Depot, also without it.
        Assert.Equal({"3", "2"}, Database.Col(Db.Cost.GetProductLevelAccess(0, 1, Db.Cnn), "ProductLevelID"))
        Assert.Equal({"5", "6"}, Database.Col(Db.Cost.GetProductLevelAccess(-99, 1, Db.Cnn), "ProductLevelID"))
        ' Role 2 gets North, its only undeleted StaffAccess link, even though the first argument
        ' is 3. South is linked only to role 3.
        Assert.Equal({"North"}, Database.Col(Db.Cost.GetProductLevelAccess(3, 2, Db.Cnn), "ProductLevelName"))
        ' Role 2's inventories come from StaffRoleAccessInventory, which gives Depot only.
        Assert.Equal({"Depot"}, Database.Col(Db.Cost.GetProductLevelAccess(-99, 2, Db.Cnn), "ProductLevelName"))
    End Sub

    <Fact>
    Public Sub PickListsLeaveOutDeletedRowsAndOtherShopsAndGroups()
        Db.Exec("INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID, Deleted) VALUES " &
                "(1, 'G2', 'Drinks', 2, 0), (2, 'G1', 'Food', 2, 0), (3, 'G3', 'Old', 2, 1), (4, 'G0', 'South food', 3, 0)",
                "INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName, Deleted) VALUES " &
                "(1, 1, 'D1', 'Beer', 0), (2, 2, 'D2', 'Soup', 0), (3, 2, 'D3', 'Gone', 1), (4, 3, 'D4', 'In old group', 0), (5, 4, 'D5', 'South soup', 0)",
                "INSERT INTO MaterialGroup (MaterialGroupID, MaterialGroupCode, MaterialGroupName, Deleted) VALUES (1, 'M2', 'Dry', 0), (2, 'M1', 'Fresh', 0), (3, 'M0', 'Old', 1)",
                "INSERT INTO MaterialDept (MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName, Deleted) VALUES (1, 1, 'R1', 'Rice', 0), (2, 2, 'V1', 'Veg', 0), (3, 2, 'V0', 'Gone', 1)")
        ' Shop 2's groups list in code order, leaving out the deleted Old group and South food
        ' from shop 3.
        Assert.Equal({"G1 - Food", "G2 - Drinks"}, Database.Col(Db.Cost.ListProductGroup(Db.Cnn, 2), "ProductGroupCodeName"))
        ' Departments follow their group's code, so Soup (G1) comes before Beer (G2). Gone is
        ' deleted, and In old group sits in a deleted group. A group ID as the third argument
        ' narrows the list to that group.
        Assert.Equal({"D2 - Soup", "D1 - Beer"}, Database.Col(Db.Cost.ListProductDept(Db.Cnn, 2, 0), "ProductDeptCodeName"))
        Assert.Equal({"D1 - Beer"}, Database.Col(Db.Cost.ListProductDept(Db.Cnn, 2, 1), "ProductDeptCodeName"))
        ' Shop 0 lists the departments of every shop, with D5 first because its group code is G0.
        Assert.Equal({"D5", "D2", "D1"}, Database.Col(Db.Cost.ListProductDept(Db.Cnn, 0, 0), "ProductDeptCode"))
        ' Material groups come in code order without the deleted M0. Department lists leave out
        ' the deleted V0, and group 0 gives the departments of every group.
        Assert.Equal({"M1 - Fresh", "M2 - Dry"}, Database.Col(Db.Cost.ListMaterialGroup(Db.Cnn), "MaterialGroupCodeName"))
        Assert.Equal({"V1 - Veg"}, Database.Col(Db.Cost.ListMaterialDept(Db.Cnn, 2), "MaterialDeptCodeName"))
        Assert.Equal({"R1", "V1"}, Database.Col(Db.Cost.ListMaterialDept(Db.Cnn, 0), "MaterialDeptCode"))
    End Sub
End Class
