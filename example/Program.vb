' Calls the library the way a back-office page does: an open connection, the month's dates as
' SQL date literals, and the report's HTML rows wrapped in a table.
Module Program
    ''' <summary>
    ''' Builds a throwaway example database from Schema.sql, seeds one shop's December sales and
    ''' unit costs, then prints the product cost report as HTML and its net total.
    ''' </summary>
    Sub Main()
        ' When the COSTING_DB environment variable is set, it replaces the local fallback
        ' connection string.
        Dim server As String = If(Environment.GetEnvironmentVariable("COSTING_DB"), "Server=127.0.0.1;Port=3307;User ID=costing;Password=costing")
        Using cnn As New MySqlConnection(server)
            cnn.Open()
            ' Dropping and recreating the database makes every run start from the same empty
            ' schema. USE has to run before the script so that its tables are created in this
            ' database. The whole script file is sent as a single command text.
            Run(cnn, "DROP DATABASE IF EXISTS costing_example", "CREATE DATABASE costing_example", "USE costing_example",
                IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")))

            ' What the point-of-sale front end leaves behind: a shop, its products with their unit
            ' costs for December (costing mode -1), and two closed bills.
            Run(cnn, "INSERT INTO ProductLevel (ProductLevelID, ProductLevelName, IsShop) VALUES (2, 'North', 1)",
                "INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (1, 'G1', 'Food', 2), (2, 'G2', 'Drinks', 2)",
                "INSERT INTO ProductDept (ProductDeptID, ProductGroupID, ProductDeptCode, ProductDeptName) VALUES (1, 1, 'D1', 'Soup'), (2, 2, 'D2', 'Beer')",
                "INSERT INTO Products (ProductID, ProductCode, ProductName, ProductDeptID) VALUES (1, 'A1', 'Tom yum', 1), (2, 'A2', 'Tom kha', 1), (3, 'B1', 'Lager', 2)",
                "INSERT INTO ProgramPropertyValue (ProgramTypeID, PropertyID, KeyID, PropertyValue) VALUES (2, 4, 1, -1)",
                "INSERT INTO ProductCostGroup (ProductCostGroupID, CostGroupName, StartDate, EndDate) VALUES (1, 'December', '2026-12-01', '2027-01-01')",
                "INSERT INTO ProductCostGroupLinkShop (ProductCostGroupID, ProductLevelID) VALUES (1, 2)",
                "INSERT INTO ProductCostTable (ProductCostGroupID, ProductID, ProductCost) VALUES (1, 1, 35), (1, 2, 30), (1, 3, 22)",
                "INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, TransactionStatusID, ReceiptID) VALUES (1, 1, 2, '2026-12-03 12:10', 2, 1), (2, 1, 2, '2026-12-04 19:30', 2, 2)",
                "INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, Amount) VALUES (1, 1, 1, 1, 2), (1, 1, 2, 3, 3), (2, 1, 1, 2, 1), (2, 1, 2, 3, 2)",
                "INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalRetailPrice, TotalPrice, SalePrice, MemberDiscount) VALUES " &
                "(1, 1, 1, 240, 240, 216, 24), (1, 1, 2, 180, 180, 180, 0), (2, 1, 1, 110, 110, 110, 0), (2, 1, 2, 120, 120, 120, 0)")

            ' The report call fills both of these through ByRef parameters.
            Dim html As String = "", grandTotal As Double
            Dim report As New CostClass
            ' The two date literals run from the first of December to the first of January, which
            ' is the span of the December cost group seeded above. The month and year arguments
            ' name that same month.
            report.SaleCostReportByProduct(Nothing, html, grandTotal, 0, Nothing, True, "#eeeeee", "#cccccc", 1, 0, False, True, False, 0,
                                           "{ d '2026-12-01' }", "{ d '2027-01-01' }", 2, 0, 0, True, 12, 2026, cnn)
            ' A line break before each <tr puts every row on its own output line. Only the opening
            ' table tag is added here.
            Console.WriteLine("<table>" & html.Replace("<tr", vbLf & "<tr"))
            Console.WriteLine("Net sales: " & grandTotal.ToString("#,##0.00"))
        End Using
    End Sub

    ''' <summary>
    ''' Runs the statements in the given order on one connection, so a USE affects the statements
    ''' after it. An exception from any statement stops the rest.
    ''' </summary>
    Private Sub Run(ByVal cnn As MySqlConnection, ByVal ParamArray sql() As String)
        For Each statement As String In sql
            Using cmd As New MySqlCommand(statement, cnn)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub
End Module
