' Cost periods and the material prices in them.
Public Class MaterialCostTests
    Inherits DbTest

    ''' <summary>
    ''' Two consecutive periods, November and December 2026, each ending on the first day of the
    ''' next month. Their insert and update stamps are left null.
    ''' </summary>
    Sub New()
        ' MaterialCostGroupID, StartDate, EndDate, InsertStaffID, UpdateStaffID, InsertDate, UpdateDate
        Insert("MaterialCostGroup", {1, "2026-11-01", "2026-12-01", 1, 1, Nothing, Nothing}, {2, "2026-12-01", "2027-01-01", 1, 1, Nothing, Nothing})
    End Sub

    <Fact>
    Sub CostPeriodsAllOrOne()
        ' The range text shows the month before EndDate as its end, so 2026-11-01 to 2026-12-01
        ' reads 11/2026 - 11/2026. 0 lists all periods, and a positive ID lists only that period.
        Assert.Equal("11/2026 - 11/2026,12/2026 - 12/2026", Col(cost.MaterialCostGroup(0, cnn), "DateRangeString"))
        Assert.Equal("2", Col(cost.MaterialCostGroup(2, cnn), "MaterialCostGroupID"))
    End Sub

    <Fact>
    Sub AddUpdateCostGroupAddsUnderTheNextIdChangesAndSkipsEmptyDates()
        ' The two-second margin on each side lets the stored timestamp fall near, not exactly at,
        ' the test's own clock.
        Dim before = Now.AddSeconds(-2)
        ' -1 adds a period. The test expects ID 3, one above the highest existing ID, with staff 7
        ' as inserter and equal insert and update stamps.
        cost.AddUpdateCostGroup(-1, "{ d '2027-01-01' }", "{ d '2027-02-01' }", 7, cnn)
        Dim added = Query("select * from MaterialCostGroup where MaterialCostGroupID=3").Rows(0)
        Assert.Equal(#1/1/2027#, added("StartDate"))
        Assert.Equal(7, added("InsertStaffID"))
        Assert.InRange(CDate(added("InsertDate")), before, Now.AddSeconds(2))
        Assert.Equal(added("InsertDate"), added("UpdateDate"))

        ' An existing ID updates in place: period 3 ends in March and records staff 8 as updater.
        cost.AddUpdateCostGroup(3, "{ d '2027-01-01' }", "{ d '2027-03-01' }", 8, cnn)
        ' An end date of only a space adds nothing, because no period 4 shows up in the final
        ' list.
        cost.AddUpdateCostGroup(-1, "{ d '2027-04-01' }", " ", 7, cnn)
        ' An empty start date changes nothing: period 3 keeps its March end and staff 8.
        cost.AddUpdateCostGroup(3, "", "{ d '2027-05-01' }", 9, cnn)
        Assert.Equal("1 2026-12-01 1,2 2027-01-01 1,3 2027-03-01 8", Col(Query("select concat(MaterialCostGroupID,' ',EndDate,' ',UpdateStaffID) AS x from MaterialCostGroup order by MaterialCostGroupID"), "x"))
    End Sub

    <Fact>
    Sub MaterialPricesOfAPeriodWithTheirFilters()
        ' Materials 1 and 2 are live, and material 3 is deleted, so it never appears in the lists
        ' below.
        Insert("MaterialGroup", {1, 0}, {2, 0})
        Insert("MaterialDept", {1, 1, 0}, {2, 2, 0})
        Insert("Materials", {1, 1, "M001", "Flour", 0}, {2, 2, "M002", "Sugar", 0}, {3, 1, "M003", "Old flour", 1})
        Insert("UnitLarge", {1, "Bag"})
        ' Only material 1 has a price in period 2. Material 2 is still listed, with an empty price
        ' and unit, as the assertions below expect.
        Insert("MaterialCostTable", {2, 1, 1, 300, 1, 1000}, {1, 2, 1, 90, 1, 1000})
        Dim all = cost.SetMaterialCost(2, 0, 0, 0, "", "", cnn)
        Assert.Equal("1,2", Col(all, "MaterialID"))
        Assert.Equal("300.0000,", Col(all, "MaterialPrice"))
        Assert.Equal("Bag,", Col(all, "UnitLargeName"))
        ' Each of the three numeric filters narrows the list to one material, and 0 leaves that
        ' filter off.
        Assert.Equal("2", Col(cost.SetMaterialCost(2, 2, 0, 0, "", "", cnn), "MaterialID"))
        Assert.Equal("1", Col(cost.SetMaterialCost(2, 0, 1, 0, "", "", cnn), "MaterialID"))
        Assert.Equal("2", Col(cost.SetMaterialCost(2, 0, 0, 2, "", "", cnn), "MaterialID"))
        ' The search text "sug" is expected to match Sugar despite the different case.
        Assert.Equal("2", Col(cost.SetMaterialCost(2, 0, 0, 0, "sug", "", cnn), "MaterialID"))
        ' The last argument is raw ORDER BY text, here reversing the list by code.
        Assert.Equal("2,1", Col(cost.SetMaterialCost(2, 0, 0, 0, "", "a.MaterialCode DESC", cnn), "MaterialID"))
    End Sub

    <Fact>
    Sub SavingMaterialPricesInsertsUpdatesSkipsTextAndStampsThePeriod()
        ' Unit 4 converts to small unit 1 at 1000, which the saved row copies as UnitSmallID and
        ' UnitSmallRatio.
        Insert("UnitRatio", {4, 1, 1000})
        ' Fields are keyed MaterialID:id and MaterialUnit:id. "1,200" is saved as 1200, and "abc"
        ' is not a number, so material 2 gets no row.
        cost.UpdateMaterialCost(Posted("MaterialCostGroupIDUpdate", "2", "MaterialID:1", "1,200", "MaterialUnit:1", "4", "MaterialID:2", "abc", "MaterialUnit:2", "4"), cnn)
        Assert.Equal("1 1200.0000 4 1 1000.0000", Col(Query("select concat_ws(' ',MaterialID,MaterialPrice,SelectUnitLargeID,UnitSmallID,UnitSmallRatio) AS x from MaterialCostTable where MaterialCostGroupID=2 order by MaterialID"), "x"))
        Dim before = Now.AddSeconds(-2)
        ' A second post for the same material overwrites its price, leaving one row, and stamps
        ' the period's UpdateDate.
        cost.UpdateMaterialCost(Posted("MaterialCostGroupIDUpdate", "2", "MaterialID:1", "1250", "MaterialUnit:1", "4"), cnn)
        Assert.Equal("1250.0000", Col(Query("select MaterialPrice from MaterialCostTable"), "MaterialPrice"))
        Assert.InRange(CDate(Query("select UpdateDate from MaterialCostGroup where MaterialCostGroupID=2").Rows(0)(0)), before, Now.AddSeconds(2))
    End Sub
End Class
