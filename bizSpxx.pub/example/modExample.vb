''' <summary>
''' The library's example: run it from the start layout's diska folder. It starts the business
''' layer on the Access file ydsale.mdb, creates the database, adds two products and finds one
''' by keyword.
''' </summary>
Module modExample

    Sub Main()
        Dim sBiz As New clsTBizSpxx(EnumDbType.DbTypeAccess)
        sBiz.IsTesting = True
        Console.WriteLine("创建数据库: " & sBiz.bizDbDataCreateDb())
        Dim rowInsert As dsSpxx.商品信息Row = Nothing
        sBiz.bizSpxxAddSpxxToLocal(Nothing, rowInsert, "6901234567892", "可口可乐", "饮料", "kkkl", "500ml", "瓶", "3.50", "红", "可口可乐公司", False, "10")
        sBiz.bizSpxxAddSpxxToLocal(Nothing, rowInsert, "6907654321098", "百事可乐", "饮料", "bskl", "600ml", "瓶", "3.00", "蓝", "百事公司", False, "10")
        Dim dsFound As New dsSpxx
        sBiz.bizSpxxGetSpxxFilterByKeyword("百事", dsFound)
        For Each row As dsSpxx.商品信息Row In dsFound.商品信息.Rows
            Console.WriteLine("找到商品: " & row.商品条码 & " " & row.商品名称 & " " & row.预设售价)
        Next
    End Sub

End Module
