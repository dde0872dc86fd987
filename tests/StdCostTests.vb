' Standard costs of materials and products.
Public Class StdCostTests
    Inherits DbTest

    ''' <summary>
    ''' The bounds of December 2026, passed as ODBC date literals.
    ''' </summary>
    Const December = "{ d '2026-12-01' }", January = "{ d '2027-01-01' }"

    Sub New()
        Insert("ProductLevel", {2, "Shop A", 2, 1, 0, 0, 0}, {3, "Shop B", 3, 1, 0, 2, 0})
        Insert("Materials", {1, 1, "M001", "Flour", 0}, {2, 1, "M002", "Sugar", 0})
        Insert("UnitSmall", {1, "g"})
        Insert("MaterialCostGroup", {1, "2026-11-01", "2026-12-01", 1, 1, Nothing, Nothing}, {2, "2026-12-01", "2027-01-01", 1, 1, Nothing, Nothing})
        ' Flour has a price in both periods, November and December. Sugar has none, so it costs 0
        ' wherever it is listed.
        Insert("MaterialCostTable", {1, 1, 1, 250, 1, 1000}, {2, 1, 1, 300, 1, 1000})
    End Sub

    ' Two receipts of flour at shop 2 in December, one in November.
    Sub StockDocuments()
        ' This row sets the costing type to 0, which makes MaterialStdCost use the receipts below.
        Insert("ProgramPropertyValue", {2, 4, 1, 0})
        ' DocumentTypeID, ShopID, LangID, MovementInStock, CalculateStandardProfitLoss
        Insert("DocumentType", {2, 2, 1, 1, 1})
        ' DocumentID, ShopID, DocumentTypeID, DocumentStatus, DocumentDate, ProductLevelID
        Insert("Document", {1, 2, 2, 2, "2026-12-05", 2}, {2, 2, 2, 2, "2026-12-20", 2}, {3, 2, 2, 2, "2026-11-20", 2})
        ' DocumentID, ShopID, ProductID, ProductPricePerUnit, ProductNetPrice, UnitSmallAmount
        Insert("DocDetail", {1, 2, 1, 0.3, 3000, 10000}, {2, 2, 1, 0.32, 1600, 5000}, {3, 2, 1, 1, 999, 1})
    End Sub

    ' Cake 10 and sandwich 30 made of flour, box 40 of two cakes; sets 20 and 21 sold with three and one sandwich.
    Sub SaleOfSets()
        Insert("Products", {10, 1, "1001", "Cake", 0, 0}, {20, 1, "2001", "Set A", 2, 0}, {21, 1, "2002", "Set B", 2, 0}, {30, 1, "3001", "Sandwich", 0, 0}, {40, 1, "4001", "Box", 1, 0})
        Insert("PComponentGroup", {1, 10, Nothing}, {1, 30, Nothing}, {1, 40, Nothing})
        ' Cake takes 200 g of flour and the sandwich 100 g. The box takes 2 of cake 10.
        Insert("ProductComponent", {1, 10, 1, 200, 1}, {1, 30, 1, 100, 1}, {1, 40, 10, 2, 1})
        ' TransactionID, ComputerID, ShopID, SaleDate, ReceiptID, ReceiptMonth, ReceiptYear, DocType, TransactionStatusID
        Insert("OrderTransaction", {1, 1, 2, "2026-12-10", 1, 12, 2026, 8, 2})
        ' OrderDetailID, TransactionID, ComputerID, ProductID, ProductSetType, Amount
        Insert("OrderDetail", {1, 1, 1, 20, 2, 1}, {2, 1, 1, 30, 0, 3}, {3, 1, 1, 21, 2, 1}, {4, 1, 1, 30, 0, 1})
        Insert("OrderSpaProductSetLinkDetail", {2, 1, 1, 1, 30})
        Insert("OrderProductLinkDetail", {4, 1, 1, 3, 30})
    End Sub

    Function MaterialCosts(table As String) As String
        Return Col(Query("select concat_ws(' ',MaterialID,TotalPrice,TotalAmount,BeginningPricePerUnit,PricePerUnit) AS x from " & table & " order by MaterialID"), "x")
    End Function

    Function ProductCosts() As String
        Return Col(Query("select concat(ProductID,' ',TotalProductCost) AS x from ProductCostT order by ProductID"), "x")
    End Function

    <Fact>
    Sub MaterialStdCostByCostingType()
        ' With no costing type set, flour shows the December figures and 250 from November as its
        ' beginning price. Sugar still gets a row of zeros.
        cost.MaterialStdCost("StdCostT", 12, 2026, 2, cnn)
        Assert.Equal("1 300.0000 1000.0000 250.0000 1.0000,2 0.0000 1.0000 0.0000 1.0000", MaterialCosts("StdCostT"))

        ' Costing type -1 leaves the result table empty.
        Insert("ProgramPropertyValue", {2, 4, 1, -1})
        cost.MaterialStdCost("StdCostT", 12, 2026, 2, cnn)
        Assert.Equal("", MaterialCosts("StdCostT"))

        ' Clears the -1 setting, so StockDocuments can set type 0 afresh.
        Exec("TRUNCATE TABLE ProgramPropertyValue")
        StockDocuments()
        cost.MaterialStdCost("StdCostT", 12, 2026, 2, cnn)
        Assert.Equal("1 4600.0000 15000.0000 0.0000 0.3067", MaterialCosts("StdCostT"))
    End Sub

    <Fact>
    Sub OldMaterialStdCostReadsTheLevelThatTheShopNames()
        StockDocuments()
        ' Shop 3 is passed, yet the expected figures are those of shop 2's December receipts.
        cost.MaterialStdCost_Old("StdCostOld", 12, 2026, 3, cnn)
        Assert.Equal("1 4600.0000 15000.0000 0.0000 0.3067", MaterialCosts("StdCostOld"))
    End Sub

    <Fact>
    Sub ProductStdCostFromComponentsAndSoldSets()
        SaleOfSets()
        cost.ProductStdCost("ProductCostT", 2, 12, 2026, December, January, cnn)
        ' These figures work out with flour at 0.3 a gram. Cake (200 g) gives 60 and sandwich (100
        ' g) gives 30. The box of two cakes gives 120. Set A sold three sandwiches, giving 90, and
        ' Set B sold one, giving 30.
        Assert.Equal("10 60.0000,20 90.0000,21 30.0000,30 30.0000,40 120.0000", ProductCosts())
    End Sub

    <Fact>
    Sub ProductStdCostFromProductCostTableForCostingTypeMinusOne()
        SaleOfSets()
        ' With type -1, costs come from ProductCostTable, so only cake 10 at 55 is expected.
        Insert("ProgramPropertyValue", {2, 4, 1, -1})
        Insert("ProductCostTable", {"1001", 55})
        cost.ProductStdCost("ProductCostT", 2, 12, 2026, December, January, cnn)
        Assert.Equal("10 55.0000", ProductCosts())
    End Sub

    <Fact>
    Sub FlexibleProductStdCostListsEachSaleOfTheSet()
        SaleOfSets()
        ' One row per sale of set 20: transaction 1, three sandwiches 3001, with flour at 100 g
        ' and 300 as TotalPrice.
        Dim rows = cost.FlexibleProductStdCost(20, 2, 12, 2026, December, January, cnn)
        Assert.Equal("1 2001 3001 3.0000 Flour 100.0000 g 300.0000", String.Join(" ", From c In {"TransactionID", "ProductCode", "SubProductCode", "SubAmount", "MaterialName", "MaterialAmount", "UnitSmallName", "TotalPrice"} Select Col(rows, c)))
    End Sub
End Class
