Imports MySql.Data.MySqlClient

''' <summary>
''' Groups cost-related reads and writes over a MySQL connection that the caller supplies and keeps
''' open. Several methods build scratch tables whose names come from the caller or from a clock
''' stamp, fill them with INSERT ... SELECT, and drop them again, so concurrent callers need
''' distinct table names.
''' </summary>
Public Class CostClass
    ''' <summary>
    ''' Shared helper for every query here: List returns rows as a DataTable, and sqlExecute runs a
    ''' statement without reading rows.
    ''' </summary>
    Dim objDB As New MySQL5DBClass.POSControl.CDBUtil
    ''' <summary>
    ''' Supplies CurrentDateTime, which is concatenated into SQL without quotes, so its text must
    ''' already be a valid SQL date expression.
    ''' </summary>
    Dim DateTimeUtil As New GlobalFunctions.MyDateTime

    ''' <summary>
    ''' Lists the product levels a staff role may use. ProductLevelID is only tested against -99,
    ''' which selects levels flagged IsInv; any other value selects levels flagged IsShop. Levels
    ''' with an ID of 1 or below are always left out.
    ''' </summary>
    Function GetProductLevelAccess(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        ' Role 1 sees every matching level without an access check; other roles are narrowed by a
        ' join on their role ID.
        If StaffRoleID = 1 Then
            If ProductLevelID = -99 Then
                Return objDB.List("SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName", objCnn)
            Else
                Return objDB.List("SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName", objCnn)
            End If
        Else
            If ProductLevelID = -99 Then
                ' Inventory access comes from StaffRoleAccessInventory and shop access, in the
                ' next branch, from StaffAccess; a role with no rows in the relevant table gets an
                ' empty table.
                Return objDB.List("SELECT * FROM ProductLevel a, StaffRoleAccessInventory b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsInv=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" & StaffRoleID.ToString & " ORDER BY ProductLevelOrder,ProductLevelName", objCnn)
            Else
                Return objDB.List("SELECT * FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" & StaffRoleID.ToString & " ORDER BY ProductLevelOrder,ProductLevelName", objCnn)
            End If
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the table TableName with one row per material, holding costing figures for
    ''' SelMonth/SelYear. The branch depends on the costing type: -2 copies prices from
    ''' MaterialCostGroup periods, -1 leaves the table empty, and any other value derives prices
    ''' from stock documents. In every branch the final table has the same eight columns, which
    ''' ProductStdCost and FlexibleProductStdCost join on MaterialID.
    ''' </summary>
    Function MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim I As Integer
        Dim CurrentStartDate As String
        Dim PrevStartDate As String
        Dim PrevMonth, PrevYear As Integer

        Dim CostProductLevelID As Integer = 0
        Dim CostingType As Integer = -2
        ' The costing type is read from the first matching ProgramPropertyValue row; when no row
        ' is found, CostingType stays -2.
        Dim dsProperty As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)

        Dim sSQLString, sSQLString2 As String
        Dim dsMaterial, dsMaterialPrev As DataTable
        Dim CurrentMaterialCostGroupID, PrevMaterialCostGroupID As Integer
        Dim dsTempMaterial As DataTable
        Dim strMaterialLst As String
        Dim strBuilder As Text.StringBuilder

        If dsProperty.Rows.Count > 0 Then
            CostingType = dsProperty.Rows(0)("PropertyValue")
            ' A positive costing type doubles as the product level ID whose documents feed the
            ' stock totals, 0 uses ShopID, and negative values leave the level at 0.
            If CostingType > 0 Then
                CostProductLevelID = dsProperty.Rows(0)("PropertyValue")
            ElseIf CostingType = 0 Then
                CostProductLevelID = ShopID
            End If
        End If

        ' Built as an ODBC date escape so MySQL reads it as a date; the month is not zero-padded,
        ' so SelMonth 3 with SelYear Y gives { d 'Y-3-1' }.
        CurrentStartDate = "{ d '" & SelYear.ToString & "-" & SelMonth.ToString & "-1' }"

        ' January rolls back to December of the previous year: SelMonth 1 with SelYear Y gives
        ' PrevMonth 12 and PrevYear Y-1. Any other month just subtracts one.
        If SelMonth = 1 Then
            PrevMonth = 12
            PrevYear = SelYear - 1
        Else
            PrevMonth = SelMonth - 1
            PrevYear = SelYear
        End If

        PrevStartDate = "{ d '" & PrevYear.ToString & "-" & PrevMonth.ToString & "-1' }"

        sSQLString2 = ""

        ' Period-based costing picks the cost group whose half-open range [StartDate, EndDate)
        ' contains the first day of the selected month, and the group containing the first day of
        ' the previous month. When groups overlap, the earliest StartDate wins because only row 0
        ' is read.
        If CostingType = -2 Then
            sSQLString = "select * from MaterialCostGroup where StartDate <= " & CurrentStartDate & " AND EndDate > " & CurrentStartDate & " order by StartDate"
            sSQLString2 = sSQLString2 & "<br>" & sSQLString
            dsMaterial = objDB.List(sSQLString, objCnn)

            sSQLString = "select * from MaterialCostGroup where StartDate <= " & PrevStartDate & " AND EndDate > " & PrevStartDate & " order by StartDate"
            sSQLString2 = sSQLString2 & "<br>" & sSQLString
            dsMaterialPrev = objDB.List(sSQLString, objCnn)

            CurrentMaterialCostGroupID = 0
            PrevMaterialCostGroupID = 0

            If dsMaterial.Rows.Count > 0 Then
                CurrentMaterialCostGroupID = dsMaterial.Rows(0)("MaterialCostGroupID")
            End If

            If dsMaterialPrev.Rows.Count > 0 Then
                PrevMaterialCostGroupID = dsMaterialPrev.Rows(0)("MaterialCostGroupID")
            End If

            ' Dropping first means the create always starts from an empty table, so figures from
            ' an earlier run never mix into this one.
            objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
            objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)

            ' The left joins give every material in Materials a row. Where the current group has
            ' no cost row, the price is 0 and the amount 1; where the previous group has none, the
            ' beginning price is 0 and the beginning amount 1. The literal 1 fills PricePerUnit,
            ' and the receipt totals repeat the current price and amount. Columns are matched by
            ' position, so the select order must follow the CREATE TABLE above.
            sSQLString = " select a.MaterialID,IF(b.MaterialPrice is NULL,0,b.MaterialPrice) AS TotalPrice ,IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS TotalAmount,IF(c.MaterialPrice is NULL,0,c.MaterialPrice) AS BeginningPricePerUnit,IF(c.UnitSmallRatio is NULL,1,c.UnitSmallRatio) As BeginningAmount,1,IF(b.MaterialPrice is NULL,0,b.MaterialPrice) AS RecTotalPrice,IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS RecTotalAmount from Materials a left outer join MaterialCostTable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" & CurrentMaterialCostGroupID.ToString & " left outer join MaterialCostTable c ON a.MaterialID=c.MaterialID AND c.MaterialCostGroupID=" & PrevMaterialCostGroupID.ToString
            objDB.sqlExecute("insert into " & TableName & sSQLString, objCnn)
            sSQLString2 = sSQLString2 & "<br>" & sSQLString

        ElseIf CostingType = -1 Then
            ' With costing type -1, materials carry no standard cost here; the table is recreated
            ' empty, so joins against it yield NULL cost columns.
            objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
            objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)

        Else
            ' Beginning prices come from ProductPricePerUnit on status-2 documents of type 10,
            ' dated in the selected month, for product level ShopID.
            sSQLString = "select b.ProductID AS MaterialID,b.ProductPricePerUnit from document a, docdetail b, documenttype c where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and a.documenttypeid=10 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & ShopID.ToString

            objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)
            ' The primary key allows one beginning price per material, so a second document line
            ' for the same product in the month makes the insert raise a duplicate-key error.
            objDB.sqlExecute("create table if not exists " & TableName & "_Begin (MaterialID int, BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
            objDB.sqlExecute("insert into " & TableName & "_Begin " & sSQLString, objCnn)

            dsTempMaterial = objDB.List("select * from " & TableName & "_Begin", objCnn)

            ' Collects the material IDs now in _Begin into a comma list closed by a trailing 0.
            ' For example, IDs 5 and 8 give "5,8,0" and an empty table gives "0", so the NOT IN
            ' clause below is never empty.
            strBuilder = New Text.StringBuilder
            For I = 0 To dsTempMaterial.Rows.Count - 1
                strBuilder = strBuilder.Append(dsTempMaterial.Rows(I)("MaterialID").ToString & ",")
            Next
            strBuilder = strBuilder.Append("0")
            strMaterialLst = strBuilder.ToString

            If Trim(strMaterialLst) = "" Then
                strMaterialLst = "0"
            End If

            ' Only materials that exist in Materials and are absent from that list pass this
            ' filter, so nothing already keyed in _Begin is inserted twice.
            sSQLString = " select b.MaterialID,a.BeginningPricePerUnit from " & TableName & "_Begin a left outer join Materials b ON a.MaterialID=b.MaterialID where b.MaterialID is not NULL AND b.MaterialID NOT IN (" & strMaterialLst & ")"
            objDB.sqlExecute("insert into " & TableName & "_Begin " & sSQLString, objCnn)

            objDB.sqlExecute("Drop Table If Exists " & TableName & "_Rec", objCnn)
            objDB.sqlExecute("create table if not exists " & TableName & "_Rec (MaterialID int, RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)

            ' Receipt totals per material for ShopID in the month, from status-2 documents of
            ' types 2 and 39. Quantity is the document type's MovementInStock times the line's
            ' UnitSmallAmount; value is the same multiplier times ProductNetPrice.
            sSQLString = " select b.ProductID as MaterialID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount from document a, docdetail b, documenttype c where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and c.DocumentTypeID IN (2,39) and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & ShopID.ToString & " group by b.ProductID"
            objDB.sqlExecute("insert into " & TableName & "_Rec " & sSQLString, objCnn)

            ' Stock totals differ from the receipt totals in two ways: every document type flagged
            ' calculatestandardprofitloss counts, and the level is CostProductLevelID rather than
            ' ShopID. The left join attaches the beginning price, which defaults to 0 for
            ' materials without one.
            sSQLString = " select b.ProductID as MaterialID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount,IF(d.BeginningPricePerUnit is NULL,0,d.BeginningPricePerUnit) AS BeginningPricePerUnit from (document a, docdetail b, documenttype c) left outer join " & TableName & "_Begin d ON b.ProductID=d.MaterialID where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & CostProductLevelID.ToString & " group by b.ProductID"

            objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
            objDB.sqlExecute("create table if not exists " & TableName & "_Stock (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
            objDB.sqlExecute("insert into " & TableName & "_Stock " & sSQLString, objCnn)

            ' PricePerUnit is the weighted average TotalPrice/TotalAmount, so 300 over 60 gives 5;
            ' when TotalAmount is 0 the beginning price is used instead. BeginningAmount is fixed
            ' at 1, and the left join leaves the receipt columns NULL for materials with no
            ' receipts. Only materials found in _Stock get a row.
            sSQLString = " select a.MaterialID,TotalPrice,TotalAmount,BeginningPricePerUnit,1,IF(TotalAmount = 0,BeginningPricePerUnit,TotalPrice/TotalAmount) AS PricePerUnit, RecTotalPrice, RecTotalAmount from " & TableName & "_Stock a left outer join " & TableName & "_Rec b ON a.MaterialID=b.MaterialID"

            objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
            objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
            objDB.sqlExecute("insert into " & TableName & sSQLString, objCnn)

            ' Only the _Stock and _Begin helpers are dropped; _Rec is dropped and rebuilt the next
            ' time this branch runs.
            objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
            objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)
        End If

    End Function

    ''' <summary>
    ''' Stock-based costing only, with no costing-type switch and no receipt totals. The product
    ''' level comes from the CalculateCostType column of ShopID's ProductLevel row, and the result
    ''' is a five-column table.
    ''' </summary>
    Function MaterialStdCost_Old(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim I As Integer
        Dim sSQLString As String
        Dim CostProductLevelID As Integer = 0
        Dim dsTempMaterial As DataTable
        Dim strMaterialLst As String
        Dim strBuilder As Text.StringBuilder


        ' GetProductLevel treats ShopID values 0, -1, -99, -999 and -9999 as list filters, so for
        ' those values row 0 is simply the first level in list order.
        Dim dsProductLevelParam As DataTable = GetProductLevel(ShopID, objCnn)

        If dsProductLevelParam.Rows.Count > 0 Then
            ' A CalculateCostType of 0 or less, or no row at all, leaves CostProductLevelID at 0,
            ' and every document query below then filters on product level 0.
            If dsProductLevelParam.Rows(0)("CalculateCostType") > 0 Then
                CostProductLevelID = dsProductLevelParam.Rows(0)("CalculateCostType")
            End If
        End If

        ' Unlike MaterialStdCost, beginning prices here also require calculatestandardprofitloss=1
        ' and use CostProductLevelID instead of ShopID.
        sSQLString = "select b.ProductID AS MaterialID,b.ProductPricePerUnit from document a, docdetail b, documenttype c where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documenttypeid=10 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & CostProductLevelID.ToString

        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)
        objDB.sqlExecute("create table if not exists " & TableName & "_Begin (MaterialID int, BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        objDB.sqlExecute("insert into " & TableName & "_Begin " & sSQLString, objCnn)

        dsTempMaterial = objDB.List("select * from " & TableName & "_Begin", objCnn)

        ' Same trailing-0 ID list and NOT IN filter as in MaterialStdCost.
        strBuilder = New Text.StringBuilder
        For I = 0 To dsTempMaterial.Rows.Count - 1
            strBuilder = strBuilder.Append(dsTempMaterial.Rows(I)("MaterialID").ToString & ",")
        Next
        strBuilder = strBuilder.Append("0")
        strMaterialLst = strBuilder.ToString

        If Trim(strMaterialLst) = "" Then
            strMaterialLst = "0"
        End If

        sSQLString = " select b.MaterialID,a.BeginningPricePerUnit from " & TableName & "_Begin a left outer join Materials b ON a.MaterialID=b.MaterialID where b.MaterialID is not NULL AND b.MaterialID NOT IN (" & strMaterialLst & ")"
        objDB.sqlExecute("insert into " & TableName & "_Begin " & sSQLString, objCnn)

        sSQLString = " select b.ProductID as MaterialID, sum(c.MovementInStock*b.ProductNetPrice) as totalPrice, sum(c.MovementInStock*b.UnitSmallAmount) as totalAmount,IF(d.BeginningPricePerUnit is NULL,0,d.BeginningPricePerUnit) AS BeginningPricePerUnit from (document a, docdetail b, documenttype c) left outer join " & TableName & "_Begin d ON b.ProductID=d.MaterialID where a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=c.documenttypeid and a.shopid=c.shopid and c.langid=1 and c.calculatestandardprofitloss=1 and a.documentstatus=2 and MONTH(a.documentdate) = " & SelMonth.ToString & " AND YEAR(a.documentdate) = " & SelYear.ToString & " and a.productlevelid=" & CostProductLevelID.ToString & " group by b.ProductID"

        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
        objDB.sqlExecute("create table if not exists " & TableName & "_Stock (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        objDB.sqlExecute("insert into " & TableName & "_Stock " & sSQLString, objCnn)

        ' The output keeps only five columns, with no beginning amount or receipt totals, so it
        ' does not share MaterialStdCost's layout.
        sSQLString = " select MaterialID,TotalPrice,TotalAmount,BeginningPricePerUnit,IF(TotalAmount = 0,BeginningPricePerUnit,TotalPrice/TotalAmount) AS PricePerUnit from " & TableName & "_Stock"

        objDB.sqlExecute("Drop Table If Exists " & TableName, objCnn)
        objDB.sqlExecute("create table if not exists " & TableName & " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), PricePerUnit decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        objDB.sqlExecute("insert into " & TableName & sSQLString, objCnn)

        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Stock", objCnn)
        objDB.sqlExecute("Drop Table If Exists " & TableName & "_Begin", objCnn)

    End Function

    ''' <summary>
    ''' Maps sentinel values to ProductLevel filters: 0 gives levels above 1, -1 every level, -99
    ''' inventory levels, -999 shop levels above 1, and -9999 every shop level. Any other value
    ''' fetches that single level. Deleted rows are always excluded, and results are ordered by
    ''' ProductLevelOrder, then name.
    ''' </summary>
    Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim strSQL As String
        If ProductLevelID = 0 Or (Not IsNumeric(ProductLevelID)) Then
            strSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
        Else
            If ProductLevelID = -1 Then
                strSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                If ProductLevelID = -99 Then
                    strSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 ORDER BY ProductLevelOrder,ProductLevelName"
                Else
                    If ProductLevelID = -999 Then
                        strSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
                    Else
                        If ProductLevelID = -9999 Then
                            strSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 ORDER BY ProductLevelOrder,ProductLevelName"
                        Else
                            strSQL = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID=" & ProductLevelID.ToString & " ORDER BY ProductLevelOrder,ProductLevelName"
                        End If
                    End If
                End If
            End If
        End If

        Return objDB.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Lists products with their cost from Productcosttable, one row per ProductCode, filtered by
    ''' optional product, keyword, group and department. Two temporary tables stage the result;
    ''' being temporary, they belong to objCnn's session, and both are dropped before returning.
    ''' </summary>
    Function SetProductCost(ByVal ProductGroupID As Integer, ByVal ProductDeptID As Integer, ByVal ProductID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strAnd, strSQL, strError As String
        Dim dsProduct As DataTable

        Dim i As Integer
        Dim oldProductCode As String
        Dim rowIDList As String

        Dim strBuilder As Text.StringBuilder
        ' An empty OrderParam falls back to ProductCode. The value becomes the final ORDER BY,
        ' where alias a is DummyProductCostTemp.
        If Trim(OrderParam) = "" Then
            OrderParam = " a.ProductCode"
        End If

        ' Zero or negative IDs add no filter; strAnd starts as Nothing, which VB concatenates as
        ' an empty string.
        If ProductID > 0 And IsNumeric(ProductID) Then
            strAnd = strAnd & " AND a.ProductID=" & ProductID.ToString
        End If

        If Not Trim(Keywords) = "" Then
            ' Escaped because the keyword sits inside single-quoted LIKE patterns that match
            ' anywhere in the code or name.
            Keywords = MySqlHelper.EscapeString(Keywords)
            strAnd = strAnd & " AND (a.ProductCode LIKE '%" & Keywords & "%' OR a.ProductName LIKE '%" & Keywords & "%')"
        End If

        If ProductGroupID > 0 Then
            strAnd = strAnd & " AND mg.ProductGroupID=" & ProductGroupID.ToString
        End If

        If ProductDeptID > 0 Then
            strAnd = strAnd & " AND md.ProductDeptID=" & ProductDeptID.ToString
        End If

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCost", objCnn)
        ' The AUTO_INCREMENT ID numbers each distinct code/name pair in insert order, and TotalNum
        ' records how many product rows shared that pair.
        objDB.sqlExecute("create temporary table DummyProductCost (ID int AUTO_INCREMENT UNIQUE, TotalNum int, ProductCode varchar(100), ProductName varchar(100))", objCnn)

        strSQL = "select count(*), a.ProductCode, a.ProductName from Products a, ProductDept md, ProductGroup mg where a.ProductDeptID=md.ProductDeptID AND md.ProductGroupID=mg.ProductGroupID AND a.Deleted=0 AND md.Deleted=0 AND mg.Deleted=0 " & strAnd & " group by a.ProductCode,a.ProductName order by a.ProductCode"
        objDB.sqlExecute("insert into DummyProductCost (TotalNum,ProductCode,ProductName) " & strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCostTemp", objCnn)
        objDB.sqlExecute("create temporary table DummyProductCostTemp (ProductCode varchar(100), ProductName varchar(100), ProductCost decimal(18,4))", objCnn)

        ' The join can repeat a code when Productcosttable holds several rows for it, and a code
        ' with two names already has two rows in DummyProductCost.
        strSQL = "select * from DummyProductCost a left outer join Productcosttable b ON a.ProductCode=b.ProductCode where 0=0 order by a.ProductCode"

        dsProduct = objDB.List(strSQL, objCnn)

        oldProductCode = ""
        rowIDList = ""
        strError = ""

        strBuilder = New Text.StringBuilder
        strError = strError & "<br>" & DateTimeUtil.CurrentDateTime
        ' Rows arrive sorted by code, so keeping the ID only when the code changes keeps the first
        ' row met for each code. IDs 1 and 2 for code A and ID 3 for code B give ",1,3", which
        ' becomes "0,1,3" after the prefix below.
        For i = 0 To dsProduct.Rows.Count - 1
            If oldProductCode <> dsProduct.Rows(i)("ProductCode") Then
                strBuilder = strBuilder.Append("," & dsProduct.Rows(i)("ID").ToString)
            End If
            oldProductCode = dsProduct.Rows(i)("ProductCode")
        Next

        rowIDList = strBuilder.ToString()

        ' No matching products leaves the list empty and skips the insert, so an empty table is
        ' returned. The leading 0 absorbs the first comma.
        If Not Trim(rowIDList) = "" Then
            rowIDList = "0" & rowIDList
            ' Re-joins the cost table for the chosen IDs; a product without a cost row gets a NULL
            ' ProductCost.
            objDB.sqlExecute("insert into DummyProductCostTemp (ProductCode, ProductName, ProductCost) select a.ProductCode,a.ProductName,ProductCost from DummyProductCost a left outer join Productcosttable b ON a.ProductCode=b.ProductCode where ID IN (" & rowIDList & ")", objCnn)
        End If

        strSQL = "select * from DummyProductCostTemp a order by " & OrderParam
        dsProduct = objDB.List(strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCost", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductCostTemp", objCnn)

        Return dsProduct

    End Function

    ''' <summary>
    ''' Saves product costs posted from a form. Keys shaped "ProductCode:&lt;code&gt;" with a
    ''' numeric code and a numeric value are written to ProductCostTable: a row is inserted when the
    ''' code has none and updated otherwise. Other keys are ignored. Request is late-bound, so its
    ''' Form must be a NameValueCollection.
    ''' </summary>
    Function UpdateProductCost(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim txtKeys() As String
        Dim dsProductCost As DataTable
        Dim formValues As System.Collections.Specialized.NameValueCollection = Request.Form
        txtKeys = formValues.AllKeys
        Dim i As Integer

        Dim updateID() As String
        Dim sSQLString As String

        'initial for Error Handling
        Dim strResult As String = "Test Result<br>"

        For i = 0 To txtKeys.GetUpperBound(0)
            ' The split on ":" must give exactly two parts, so a key with no colon or with two
            ' colons is skipped.
            updateID = txtKeys(i).Split(":")
            If updateID.Length = 2 Then

                If updateID(0) = "ProductCode" And IsNumeric(updateID(1)) And IsNumeric(Request.Form(txtKeys(i))) Then
                    dsProductCost = objDB.List("select ProductCode from ProductCostTable where ProductCode='" & updateID(1) & "'", objCnn)

                    If dsProductCost.Rows.Count = 0 Then
                        ' Thousands separators are stripped before the value goes into the SQL
                        ' text, so "1,250.50" becomes 1250.50.
                        sSQLString = "insert into ProductCostTable (ProductCode,ProductCost) values ('" & updateID(1) & "'," & Replace(Request.Form(txtKeys(i)), ",", "") & ")"
                        objDB.sqlExecute(sSQLString, objCnn)
                    Else
                        sSQLString = "update ProductCostTable set ProductCost='" & Replace(Request.Form(txtKeys(i)), ",", "") & "' where ProductCode='" & updateID(1) & "'"
                        objDB.sqlExecute(sSQLString, objCnn)
                    End If

                    strResult = strResult & "<br>" & sSQLString
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Lists cost periods, or only the given one when MaterialCostGroupID is positive. EndDate is
    ''' exclusive, so the end month and year come from the day before it: a group running from the
    ''' first of month 1 to the first of month 4 shows "1/Y - 3/Y". The 0=0 condition lets the
    ''' optional " AND ..." filter attach.
    ''' </summary>
    Function MaterialCostGroup(ByVal MaterialCostGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim sSQLString As String
        Dim strAnd As String

        If MaterialCostGroupID > 0 And IsNumeric(MaterialCostGroupID) Then
            strAnd = strAnd & " AND MaterialCostGroupID=" & MaterialCostGroupID.ToString
        End If

        sSQLString = "select MaterialCostGroupID,StartDate,EndDate,MONTH(StartDate) AS StartMonth, YEAR(StartDate) AS StartYear, MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndMonth, YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndYear, CONCAT(MONTH(StartDate),'/',YEAR(StartDate),' - ',MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)),'/',YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY))) AS DateRangeString from MaterialCostGroup where 0=0 " & strAnd & " order by StartDate,EndDate"

        Return objDB.List(sSQLString, objCnn)

    End Function

    ''' <summary>
    ''' Lists non-deleted materials with their group and department and, through left joins, their
    ''' price and large unit in the given cost period. Materials without a price in that period
    ''' still appear, with NULL price columns. Filters and the default order by MaterialCode follow
    ''' the same pattern as SetProductCost.
    ''' </summary>
    Function SetMaterialCost(ByVal MaterialCostGroupID As Integer, ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strAnd, sSQLString As String

        If Trim(OrderParam) = "" Then
            OrderParam = " a.MaterialCode"
        End If

        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strAnd = strAnd & " AND a.MaterialID=" & MaterialID.ToString
        End If

        If Not Trim(Keywords) = "" Then
            Keywords = MySqlHelper.EscapeString(Keywords)
            strAnd = strAnd & " AND (a.MaterialCode LIKE '%" & Keywords & "%' OR a.MaterialName LIKE '%" & Keywords & "%')"
        End If

        If MaterialGroupID > 0 Then
            strAnd = strAnd & " AND mg.MaterialGroupID=" & MaterialGroupID.ToString
        End If

        If MaterialDeptID > 0 Then
            strAnd = strAnd & " AND md.MaterialDeptID=" & MaterialDeptID.ToString
        End If

        sSQLString = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName from materialgroup mg, materialdept md, materials a left outer join materialcosttable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" & MaterialCostGroupID.ToString & " left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID where mg.materialgroupid=md.materialgroupid and md.materialdeptid=a.materialdeptid and mg.deleted=0 and md.deleted=0 and a.deleted=0 " & strAnd & " order by " & OrderParam

        Return objDB.List(sSQLString, objCnn)

    End Function

    ''' <summary>
    ''' Saves material prices posted from a form for the period named in the field
    ''' MaterialCostGroupIDUpdate. Each key "MaterialID:&lt;id&gt;" carries the price and pairs with
    ''' a field "MaterialUnit:&lt;id&gt;" holding the chosen large unit. A material is written only
    ''' when the ID, price, period and unit are all numeric.
    ''' </summary>
    Function UpdateMaterialCost(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim txtKeys() As String
        Dim dsUpdateMaterial, dsSelectUnitList As DataTable
        Dim formValues As System.Collections.Specialized.NameValueCollection = Request.Form
        txtKeys = formValues.AllKeys
        Dim i As Integer
        Dim updateID() As String
        Dim sSQLString As String
        Dim UnitCode As String

        'initial for Error Handling
        Dim strResult As String = "Test Result<br>"

        For i = 0 To txtKeys.GetUpperBound(0)
            updateID = txtKeys(i).Split(":")
            If updateID.Length = 2 Then

                If updateID(0) = "MaterialID" And IsNumeric(updateID(1)) And IsNumeric(Request.Form(txtKeys(i))) And IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
                    ' Looks for an existing price row for this material in the period, which
                    ' decides between insert and update.
                    dsUpdateMaterial = objDB.List("select MaterialID from MaterialCostTable where MaterialID=" & updateID(1) & " AND MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)

                    UnitCode = "MaterialUnit:" & updateID(1)

                    If IsNumeric(Request.Form(UnitCode)) Then

                        ' The small unit and its ratio are copied from UnitRatio for the chosen
                        ' large unit. Row 0 is read without a count check, so a UnitRatio row must
                        ' exist for every unit the form can send.
                        dsSelectUnitList = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" & Request.Form(UnitCode), objCnn)

                        If dsUpdateMaterial.Rows.Count = 0 Then
                            sSQLString = "insert into MaterialCostTable (MaterialCostGroupID,MaterialID,SelectUnitLargeID,MaterialPrice,UnitSmallID,UnitSmallRatio) values (" & Request.Form("MaterialCostGroupIDUpdate").ToString & "," & updateID(1) & "," & Request.Form(UnitCode) & "," & Replace(Request.Form(txtKeys(i)), ",", "") & "," & dsSelectUnitList.Rows(0)("UnitSmallID").ToString & "," & dsSelectUnitList.Rows(0)("UnitSmallRatio").ToString & ")"
                            objDB.sqlExecute(sSQLString, objCnn)
                        Else
                            sSQLString = "update MaterialCostTable set MaterialPrice=" & Replace(Request.Form(txtKeys(i)), ",", "") & ",SelectUnitLargeID=" & Request.Form(UnitCode) & ",UnitSmallID=" & dsSelectUnitList.Rows(0)("UnitSmallID").ToString & ",UnitSmallRatio=" & dsSelectUnitList.Rows(0)("UnitSmallRatio").ToString & " where MaterialID=" & updateID(1) & " AND MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString
                            objDB.sqlExecute(sSQLString, objCnn)
                        End If

                        strResult = strResult & "<br>" & sSQLString

                    End If

                End If

            End If
        Next

        ' The period's UpdateDate is refreshed whenever the period field is numeric, even when no
        ' material row was written.
        If IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
            sSQLString = "update MaterialCostGroup set UpdateDate=" & DateTimeUtil.CurrentDateTime & " where MaterialCostGroupID=" & Request.Form("MaterialCostGroupIDUpdate").ToString

            objDB.sqlExecute(sSQLString, objCnn)
        End If

    End Function

    ''' <summary>
    ''' Creates a cost period when MaterialCostGroupID is -1 and otherwise updates the period with
    ''' that ID. StartDate and EndDate go into the SQL unquoted, so callers must pass SQL date
    ''' expressions such as an ODBC escape. If either is blank nothing is written, yet "Success" is
    ''' still returned.
    ''' </summary>
    Function AddUpdateCostGroup(ByVal MaterialCostGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim sSQLString As String = ""
        Dim insMaterialCostGroupID As Integer
        Dim CurrentTime As String
        Dim dsMaxMaterialCostGroupID As DataTable

        CurrentTime = DateTimeUtil.CurrentDateTime

        If Not (Trim(StartDate) = "" Or Trim(EndDate) = "") Then
            If MaterialCostGroupID = -1 Then

                ' The new ID is the current maximum plus one. On an empty table MAX returns NULL,
                ' which is not numeric, so the first period gets ID 1.
                dsMaxMaterialCostGroupID = objDB.List("select Max(MaterialCostGroupID) AS MaxID from MaterialCostGroup", objCnn)

                If IsNumeric(dsMaxMaterialCostGroupID.Rows(0)("MaxID")) Then
                    insMaterialCostGroupID = dsMaxMaterialCostGroupID.Rows(0)("MaxID") + 1
                Else
                    insMaterialCostGroupID = 1
                End If

                objDB.sqlExecute("insert into MaterialCostGroup (MaterialCostGroupID,StartDate,EndDate,InsertStaffID,UpdateStaffID,InsertDate,UpdateDate) values (" & insMaterialCostGroupID.ToString & "," & StartDate & "," & EndDate & "," & StaffID.ToString & "," & StaffID.ToString & "," & CurrentTime & "," & CurrentTime & ")", objCnn)

            Else

                objDB.sqlExecute("update MaterialCostGroup set StartDate=" & StartDate & ",EndDate=" & EndDate & ",UpdateStaffID=" & StaffID.ToString & ",UpdateDate=" & CurrentTime & " where MaterialCostGroupID=" & MaterialCostGroupID.ToString, objCnn)

            End If

        End If

        Return "Success"


    End Function

    ''' <summary>
    ''' Reads the same costing-type property as MaterialStdCost but returns it only when exactly one
    ''' row exists; no row or several rows give -2.
    ''' </summary>
    Function ChkCostingType(ByVal objCnn As MySqlConnection) As Integer
        Dim dsProperty As DataTable
        Dim CostingType As Integer = -2

        dsProperty = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)
        If dsProperty.Rows.Count = 1 Then
            CostingType = dsProperty.Rows(0)("PropertyValue")
        End If

        Return CostingType

    End Function

    ''' <summary>
    ''' Lists the material breakdown of one product's sales at a shop from StartDate (inclusive) to
    ''' EndDate (exclusive), priced with the standard cost for SelMonth/SelYear. Sold sub-items from
    ''' both link-detail tables go into one staging table. MaterialStdCost builds a cost table, the
    ''' two are joined on MaterialID, and both tables are then dropped.
    ''' </summary>
    Function FlexibleProductStdCost(ByVal ProductID As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strTimeStamp, TempTableName As String
        Dim dsStdCost As DataTable
        Dim sSQLString, CostTableName As String

        ' The suffix joins the clock's parts without padding, giving each call its own staging and
        ' cost table names in the shared database.
        strTimeStamp = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        sSQLString = ""
        TempTableName = "DummyFlexibleProduct_" & strTimeStamp
        ' Joins a sale line to its linked sub-item lines and their recipe components, limited to
        ' transactions with status 2. The 23 selected columns fill the staging table by position,
        ' so x.ProductID lands in SubProductID and y.Amount in SubAmount.
        sSQLString = "select a.ShopID,a.SaleDate,a.TransactionID,a.ComputerID,b.OrderDetailID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,b.ProductID,p.ProductCode,p.ProductName,x.ProductID,p2.ProductCode,p2.ProductName,y.Amount,b.ProductSetType,e.MaterialID,m.MaterialCode,m.MaterialName,e.MaterialAmount,e.UnitSmallID,u.UnitSmallName  from ordertransaction a, orderdetail b, orderspaproductsetlinkdetail x, orderdetail y, productcomponent e, Products p, Products p2, Materials m, UnitSmall u  where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID  AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID  AND x.ProductID=e.ProductID AND a.TransactionStatusID=2  AND b.ProductID=p.ProductID AND x.ProductID=p2.ProductID AND e.MaterialID=m.MaterialID AND e.UnitSmallID=u.UnitSmallID  AND a.ShopID=" & ShopID.ToString & " AND b.ProductID=" & ProductID.ToString & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate

        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempTableName, objCnn)
        objDB.sqlExecute("create table if not exists " & TempTableName & " (ShopID int,SaleDate datetime, TransactionID int, ComputerID int, OrderDetailID int, ReceiptID int, ReceiptMonth tinyint, ReceiptYear smallint, DocType int, ProductID int, ProductCode varchar(20), ProductName varchar(100), SubProductID int, SubProductCode varchar(20), SubProductName varchar(100), SubAmount decimal(18,4), ProductSet tinyint, MaterialID int, MaterialCode varchar(20), MaterialName varchar(100), MaterialAmount decimal(18,4), UnitSmallID int, UnitSmallName varchar(100))", objCnn)

        objDB.sqlExecute("insert into " & TempTableName & " " & sSQLString, objCnn)

        ' Same shape as the query above, but the link rows come from orderproductlinkdetail
        ' instead of the set-link table.
        sSQLString = "select a.ShopID,a.SaleDate,a.TransactionID,a.ComputerID,b.OrderDetailID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,b.ProductID,p.ProductCode,p.ProductName,x.ProductID,p2.ProductCode,p2.ProductName,y.Amount,b.ProductSetType,e.MaterialID,m.MaterialCode,m.MaterialName,e.MaterialAmount,e.UnitSmallID,u.UnitSmallName  from ordertransaction a, orderdetail b, orderproductlinkdetail x, orderdetail y, productcomponent e, Products p, Products p2, Materials m, UnitSmall u  where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID  AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID  AND x.ProductID=e.ProductID AND a.TransactionStatusID=2  AND b.ProductID=p.ProductID AND x.ProductID=p2.ProductID AND e.MaterialID=m.MaterialID AND e.UnitSmallID=u.UnitSmallID  AND a.ShopID=" & ShopID.ToString & " AND b.ProductID=" & ProductID.ToString & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate

        objDB.sqlExecute("insert into " & TempTableName & " " & sSQLString, objCnn)

        CostTableName = "StdCost" & strTimeStamp
        MaterialStdCost(CostTableName, SelMonth, SelYear, ShopID, objCnn)

        ' The left join keeps component rows whose material has no cost row; their cost columns
        ' come back NULL.
        sSQLString = "select * from " & TempTableName & " a left outer join " & CostTableName & " b ON a.MaterialID=b.MaterialID order by SaleDate,TransactionID,ComputerID,OrderDetailID,ProductID"
        dsStdCost = objDB.List(sSQLString, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS " & TempTableName, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & CostTableName, objCnn)

        Return dsStdCost

    End Function

    ''' <summary>
    ''' Builds the table named by ReturnCostTable with one TotalProductCost per ProductID, and the
    ''' caller reads the costs from that table. The costing type is read the same way as in
    ''' ChkCostingType.
    ''' </summary>
    Function ProductStdCost(ByRef ReturnCostTable As String, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As Boolean

        Dim CostingType As Integer = -2
        Dim dsProperty As DataTable = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)
        Dim sSQLString, CostTableName As String

        If dsProperty.Rows.Count = 1 Then
            CostingType = dsProperty.Rows(0)("PropertyValue")
        End If

        sSQLString = ""

        ' Costing type -1 takes product costs straight from ProductCostTable by matching
        ' ProductCode; products without a cost row are left out.
        If CostingType = -1 Then
            'total
            sSQLString = "select ProductID,ProductCost from Products a, ProductCostTable b where a.ProductCode=b.ProductCode"
            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
            objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
            objDB.sqlExecute("insert into " & ReturnCostTable & " " & sSQLString, objCnn)

        Else

            ' Takes recipe rows from each product's component group that has no EndDate.
            ' ProductSet 0, 3 and 5 use their components directly. ProductSet 1 is expanded one
            ' level by multiplying amounts: 2 of a component that itself uses 0.5 of a material
            ' gives 1.0 of that material.
            sSQLString = "select a.ProductID,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid where b.EndDate is NULL and a.deleted=0 and ProductSet IN (0,3,5) UNION select a.ProductID,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join pcomponentgroup d ON c.materialid=d.productid left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID where b.EndDate is NULL and a.deleted=0 and a.ProductSet IN (1)"

            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
            objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_DummyProduct (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)

            objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & sSQLString, objCnn)

            ' Adds material use from sub-items sold in the date range, scaled by the sold quantity
            ' y.Amount; the literal 0 fills Deleted.
            sSQLString = "select b.ProductID,b.ProductSetType,e.MaterialID,(e.MaterialAmount*y.Amount) As MaterialAmount,e.UnitSmallID,0  from ordertransaction a, orderdetail b, orderspaproductsetlinkdetail x, orderdetail y, productcomponent e  where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID  AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID  AND x.ProductID=e.ProductID AND a.TransactionStatusID=2  AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate

            objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & sSQLString, objCnn)

            sSQLString = "select b.ProductID,b.ProductSetType,e.MaterialID,(e.MaterialAmount*y.Amount) As MaterialAmount,e.UnitSmallID,0  from ordertransaction a, orderdetail b, orderproductlinkdetail x, orderdetail y, productcomponent e  where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID  AND b.OrderDetailID=x.OrderLinkID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID  AND x.OrderDetailID=y.OrderDetailID AND x.TransactionID=y.TransactionID AND x.ComputerID=y.ComputerID  AND x.ProductID=e.ProductID AND a.TransactionStatusID=2  AND a.ShopID=" & ShopID.ToString & " AND a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate

            ' Same as the previous query, but reads link rows from orderproductlinkdetail.
            objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & sSQLString, objCnn)

            ' Sums amounts per product, material and unit, merging recipe rows with sales-derived
            ' rows that share the same key.
            sSQLString = "select ProductID,ProductSet,a.MaterialID,SUM(MaterialAmount) AS MaterialAmount,a.UnitSmallID,a.Deleted from " & ReturnCostTable & "_DummyProduct a left outer join Materials m ON a.MaterialID=m.MaterialID WHERE 0=0 group by ProductID,ProductSet,MaterialID,UnitSmallID,Deleted"

            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
            objDB.sqlExecute("create table if not exists " & ReturnCostTable & "_Product (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
            objDB.sqlExecute("insert into " & ReturnCostTable & "_Product " & sSQLString, objCnn)
            ' The index on ProductID serves the grouped join that computes each product's cost.
            objDB.sqlExecute("ALTER TABLE " & ReturnCostTable & "_Product ADD INDEX (ProductID)", objCnn)

            CostTableName = ReturnCostTable & "_StdCost"
            ' The cost table must carry TotalPrice and TotalAmount for the same month as the sales
            ' window.
            MaterialStdCost(CostTableName, SelMonth, SelYear, ShopID, objCnn)

            ' Each material adds its amount times the average price, so 2 units with TotalPrice
            ' 300 over TotalAmount 60 add 10. Materials missing from the cost table give NULL
            ' terms, which SUM skips.
            sSQLString = "select ProductID,SUM((a.MaterialAmount*b.TotalPrice)/b.TotalAmount) AS TotalProductCost from " & ReturnCostTable & "_Product a left outer join " & CostTableName & " b ON a.MaterialID=b.MaterialID group by a.ProductID"

            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
            objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
            objDB.sqlExecute("insert into " & ReturnCostTable & " " & sSQLString, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_StdCost ", objCnn)
        End If

    End Function

End Class
