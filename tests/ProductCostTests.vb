' The product cost list and saving it.
Public Class ProductCostTests
    Inherits DbTest

    <Fact>
    Sub ProductCostListWithItsFilters()
        ' Product 12 is deleted and is expected in no list.
        Insert("ProductGroup", {1, 0}, {2, 0})
        Insert("ProductDept", {1, 1, 0}, {2, 2, 0})
        ' ProductID, ProductDeptID, ProductCode, ProductName, ProductSet, Deleted
        Insert("Products", {10, 1, "1001", "Cake", 0, 0}, {11, 2, "1002", "Bread", 0, 0}, {12, 1, "1003", "Old cake", 0, 1})
        ' Costs are keyed by product code. Code 1002 has none, so its ProductCost comes back
        ' empty.
        Insert("ProductCostTable", {"1001", 55})
        Dim all = cost.SetProductCost(0, 0, 0, "", "", cnn)
        Assert.Equal("1001,1002", Col(all, "ProductCode"))
        Assert.Equal("55.0000,", Col(all, "ProductCost"))
        ' Each numeric filter narrows the list to one product; the third takes a product ID, here
        ' 11. "cak" matches Cake but not the deleted Old cake.
        Assert.Equal("1002", Col(cost.SetProductCost(2, 0, 0, "", "", cnn), "ProductCode"))
        Assert.Equal("1001", Col(cost.SetProductCost(0, 1, 0, "", "", cnn), "ProductCode"))
        Assert.Equal("1002", Col(cost.SetProductCost(0, 0, 11, "", "", cnn), "ProductCode"))
        Assert.Equal("1001", Col(cost.SetProductCost(0, 0, 0, "cak", "", cnn), "ProductCode"))
    End Sub

    <Fact>
    Sub SavingProductCostsInsertsAndUpdates()
        ' "1,055" is saved as 1055, and "n/a" is skipped. The second post updates 1002 to 25 in
        ' place, so each code keeps a single row.
        cost.UpdateProductCost(Posted("ProductCode:1001", "1,055", "ProductCode:1002", "20", "ProductCode:1003", "n/a"), cnn)
        cost.UpdateProductCost(Posted("ProductCode:1002", "25"), cnn)
        Assert.Equal("1001 1055.0000,1002 25.0000", Col(Query("select concat(ProductCode,' ',ProductCost) AS x from ProductCostTable order by ProductCode"), "x"))
    End Sub
End Class
