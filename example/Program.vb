' What a back-office page does: lists shops and cost periods, then the product standard costs of a month.
Module Program
    Sub Main(args As String())
        Dim shopID, month, year As Integer
        ' Exactly three integer arguments are needed: shop, month and year. A wrong count or any
        ' non-integer prints the usage line and returns before any database work.
        If args.Length <> 3 OrElse Not (Integer.TryParse(args(0), shopID) AndAlso Integer.TryParse(args(1), month) AndAlso Integer.TryParse(args(2), year)) Then
            Console.WriteLine("usage: dotnet run --project example -- SHOP MONTH YEAR")
            Return
        End If

        ' The connection string comes from COSTING_DB, falling back to the local default when the
        ' variable is unset. Every call below shares this one open connection, and the Using block
        ' closes it at the end.
        Using cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("COSTING_DB"), "Server=127.0.0.1;Port=3316;Database=costing;Uid=costing;Pwd=costing"))
            cnn.Open()
            Dim cost As New CostClass

            Console.WriteLine("Shops:")
            ' With the LevelTests data, -999 returns the shops 2 and 3 but leaves out the head
            ' office and the deleted level.
            For Each row As DataRow In cost.GetProductLevel(-999, cnn).Rows
                Console.WriteLine("  " & row("ProductLevelID") & " " & row("ProductLevelName"))
            Next

            Console.WriteLine("Cost periods:")
            ' 0 asks for every cost period rather than one ID.
            For Each row As DataRow In cost.MaterialCostGroup(0, cnn).Rows
                Console.WriteLine("  " & row("MaterialCostGroupID") & " " & row("DateRangeString"))
            Next

            ' AddMonths carries over the year, so month 12 of 2026 gives 2027-01-01. A month
            ' outside 1 to 12 makes the Date constructor throw.
            Dim nextMonth = New Date(year, month, 1).AddMonths(1)
            cost.ProductStdCost("ExampleProductCost", shopID, month, year, "{ d '" & year & "-" & month & "-1' }", "{ d '" & nextMonth.Year & "-" & nextMonth.Month & "-1' }", cnn)
            Console.WriteLine("Product standard costs of " & month & "/" & year & ":")
            For Each row As DataRow In New MySQL5DBClass.POSControl.CDBUtil().List("select ProductID, TotalProductCost from ExampleProductCost order by ProductID", cnn).Rows
                Console.WriteLine("  " & row("ProductID") & " " & row("TotalProductCost"))
            Next
        End Using
    End Sub
End Module
