' Shops, stores and the costing type.
Public Class LevelTests
    Inherits DbTest

    Sub New()
        ' ProductLevelID, ProductLevelName, ProductLevelOrder, IsShop, IsInv, CalculateCostType, Deleted
        Insert("ProductLevel", {1, "Head office", 1, 1, 1, 0, 0}, {2, "Shop A", 2, 1, 0, 0, 0}, {3, "Shop B", 3, 1, 0, 0, 0},
               {4, "Store A", 4, 0, 1, 0, 0}, {6, "Store B", 6, 0, 1, 0, 0}, {5, "Old shop", 5, 1, 0, 0, 1})
        ' The pair 5 and 3 is why GetProductLevelAccess with 5 is expected to return only shop 3.
        Insert("StaffAccess", {5, 3})
        ' The pair 5 and 4 is why the -99 call with 5 is expected to return only store 4.
        Insert("StaffRoleAccessInventory", {5, 4})
    End Sub

    <Fact>
    Sub ProductLevelAccessGivesRoleOneEveryLevelAndOtherRolesTheirOwn()
        ' With 1 as the second argument, every live level of the kind is returned: 0 gives the
        ' shops 2 and 3, and -99 gives the stores 4 and 6. The head office is left out of both.
        Assert.Equal("2,3", Col(cost.GetProductLevelAccess(0, 1, cnn), "ProductLevelID"))
        Assert.Equal("4,6", Col(cost.GetProductLevelAccess(-99, 1, cnn), "ProductLevelID"))
        Assert.Equal("3", Col(cost.GetProductLevelAccess(0, 5, cnn), "ProductLevelID"))
        Assert.Equal("4", Col(cost.GetProductLevelAccess(-99, 5, cnn), "ProductLevelID"))
    End Sub

    <Fact>
    Sub ProductLevelFilters()
        ' Traced through the inserted rows: 0 gives the shops without IsInv plus the stores. -1
        ' adds head office 1. -99 gives every IsInv row. -999 gives shops that are not IsInv.
        ' -9999 gives every IsShop row. Deleted level 5 never appears, and a positive value picks
        ' that one level.
        Assert.Equal("2,3,4,6", Col(cost.GetProductLevel(0, cnn), "ProductLevelID"))
        Assert.Equal("1,2,3,4,6", Col(cost.GetProductLevel(-1, cnn), "ProductLevelID"))
        Assert.Equal("1,4,6", Col(cost.GetProductLevel(-99, cnn), "ProductLevelID"))
        Assert.Equal("2,3", Col(cost.GetProductLevel(-999, cnn), "ProductLevelID"))
        Assert.Equal("1,2,3", Col(cost.GetProductLevel(-9999, cnn), "ProductLevelID"))
        Assert.Equal("Shop B", Col(cost.GetProductLevel(3, cnn), "ProductLevelName"))
    End Sub

    <Fact>
    Sub CostingTypeIsMinusTwoUntilSet()
        ' With no ProgramPropertyValue row the result is -2. Once a row ending in 0 is inserted,
        ' the result becomes that 0.
        Assert.Equal(-2, cost.ChkCostingType(cnn))
        Insert("ProgramPropertyValue", {2, 4, 1, 0})
        Assert.Equal(0, cost.ChkCostingType(cnn))
    End Sub
End Class
