''' <summary>
''' 本地数据库结构: 表、视图、索引只在这里定义一次, SQLite(Access类)和MariaDB(SQL Server类、互联网类)共用。
''' 有类型化DataSet的表, 列定义取自该DataSet(每个数据库列都在类型化表中); 列类型按.NET类型换成各数据库的类型。
''' </summary>
Partial Public Class clsTSpxx

    '表名, 列定义("列名:类型", 缺省String), 主键列, InitDatabase清空的级别(0 = 不清空: 设置和字典)
    Private Shared ReadOnly mTableDefines()() As String = { _
        New String() {"商品信息", dsSpxx.商品信息DataTable.Define, "操作ID", "2"}, _
        New String() {"商品调价", dsSptj.商品调价DataTable.Define, "操作ID", "1"}, _
        New String() {"参数表", dsCsb.参数表DataTable.Define, "", "2"}, _
        New String() {"商品采购", dsSpcg.商品采购DataTable.Define, "操作ID", "1"}, _
        New String() {"进货单", dsJhd.进货单DataTable.Define, "操作ID", "1"}, _
        New String() {"POS销售单", dsSpxs.POS销售单DataTable.Define, "操作ID", "1"}, _
        New String() {"POS销售商品", dsSpxs.POS销售商品DataTable.Define, "", "1"}, _
        New String() {"PDXX", dsPdxx.PDXXDataTable.Define, "", "1"}, _
        New String() {"HYXX", dsHyxx.HYXXDataTable.Define, "CZID", "2"}, _
        New String() {"HYJF", dsHyjf.HYJFDataTable.Define, "", "1"}, _
        New String() {"库存信息", dsKcxx.库存信息DataTable.Define, "商品操作ID", "1"}, _
        New String() {"库存变动", "操作ID,商品操作ID,变动原因:Int32,原有库存:Decimal,变动数量:Decimal,库存数量:Decimal,价格:Decimal,操作员,操作时间:DateTime", "操作ID", "1"}, _
        New String() {"VVINFO", dsVVInfo.VVINFODataTable.Define, "VV_ID", "2"}, _
        New String() {"全局参数", "参数代码,作用范围,参数值,操作时间:DateTime", "参数代码,作用范围", "0"}, _
        New String() {"DBSQL", "操作ID,SQLTEXT,操作时间:DateTime,EXNET:Int32", "操作ID", "1"}, _
        New String() {"VVRIGHT", "VV_ID,RIGHTTYPE,CZY,CRDATE:DateTime", "VV_ID,RIGHTTYPE", "2"}, _
        New String() {"CNCITY", dsCnCity.CNCITYDataTable.Define, "CITY_ID", "0"}, _
        New String() {"DICTBUSI", dsDictBusi.DICTBUSIDataTable.Define, "BUSI_ID", "0"}, _
        New String() {"DICTSPLB", "SPLB_CODE,SPLB_NAME", "SPLB_CODE", "0"}, _
        New String() {"SUPPLIER", "SUPPLIER_ID,SUPPLIER_NAME", "SUPPLIER_ID", "2"}}

    '字典表的行(InitTableData在表是空的时候填入): 表名, 然后每行的值按列定义的顺序以","分隔
    Private Shared ReadOnly mDictRows()() As String = { _
        New String() {"CNCITY", _
            "11,中国,北京,北京", "12,中国,天津,天津", "13,中国,河北,石家庄", "14,中国,山西,太原", "15,中国,内蒙古,呼和浩特", _
            "21,中国,辽宁,沈阳", "22,中国,吉林,长春", "23,中国,黑龙江,哈尔滨", "31,中国,上海,上海", "32,中国,江苏,南京", _
            "33,中国,浙江,杭州", "34,中国,安徽,合肥", "35,中国,福建,福州", "36,中国,江西,南昌", "37,中国,山东,济南", _
            "41,中国,河南,郑州", "42,中国,湖北,武汉", "43,中国,湖南,长沙", "44,中国,广东,广州", "45,中国,广西,南宁", _
            "46,中国,海南,海口", "50,中国,重庆,重庆", "51,中国,四川,成都", "52,中国,贵州,贵阳", "53,中国,云南,昆明", _
            "54,中国,西藏,拉萨", "61,中国,陕西,西安", "62,中国,甘肃,兰州", "63,中国,青海,西宁", "64,中国,宁夏,银川", _
            "65,中国,新疆,乌鲁木齐", "71,中国,台湾,台北", "81,中国,香港,香港", "82,中国,澳门,澳门"}, _
        New String() {"DICTBUSI", "01,超市", "02,便利店", "03,食品", "04,服装", "05,五金", "06,文具", "07,药店", "08,餐饮", "09,其它"}}

    '长文字列(MariaDB上用TEXT, 其它文字列VARCHAR(255))
    Private Const LONG_TEXT_COLUMNS As String = ",商品名称,备注,MEMOINFO,SQLTEXT,参数值,"

    '视图名, 查询
    Private Shared ReadOnly mViewDefines()() As String = { _
        New String() {"VW_SPXX_SPCG", "select a.商品条码, a.操作ID, b.商品名称, a.参考进价, a.数量, a.上次进价, a.操作员+0 as VV_ID, a.商品操作ID " & _
                                      "from 商品采购 a left join 商品信息 b on a.商品操作ID = b.操作ID"}}

    '索引名, 表名, 列
    Private Shared ReadOnly mIndexDefines()() As String = { _
        New String() {"IX_SPXX_SPTM", "商品信息", "商品条码"}, _
        New String() {"IX_SPXX_SPLB", "商品信息", "所属类别"}, _
        New String() {"IX_SPTJ_SPCZID", "商品调价", "商品操作ID"}, _
        New String() {"IX_SPCG_SPCZID", "商品采购", "商品操作ID"}, _
        New String() {"IX_SPCG_JHDCZID", "商品采购", "进货单操作ID"}, _
        New String() {"IX_XSSP_XSCZID", "POS销售商品", "销售操作ID"}, _
        New String() {"IX_XSSP_SPCZID", "POS销售商品", "商品操作ID"}, _
        New String() {"IX_KCBD_SPCZID", "库存变动", "商品操作ID"}, _
        New String() {"IX_HYJF_HYID", "HYJF", "HYID"}}

#Region "结构的定义到SQL"

    '一个.NET类型的列在本数据库上的类型
    Private Function SqlType(ByVal strColumn As String, ByVal strType As String) As String
        ' Both database kinds share one mapping, chosen by IsMdb (SQLite) or not (MariaDB). For
        ' example, CS_ID:Decimal ends with "_ID", so it becomes INTEGER on SQLite and BIGINT on
        ' MariaDB, while USEDSCORE:Decimal becomes DECIMAL(18,2) on MariaDB.
        Select Case strType
            Case "Decimal"
                If strColumn.EndsWith("_ID") Then Return If(IsMdb, "INTEGER", "BIGINT")
                Return If(IsMdb, "DECIMAL", "DECIMAL(18,2)")
            Case "Int32"
                Return "INTEGER"
            Case "Boolean"
                Return If(IsMdb, "BOOLEAN", "TINYINT(1)")
            Case "DateTime"
                Return "DATETIME"
            Case "Double"
                Return "DOUBLE"
            Case Else
                ' String and any type name not listed above land here. On SQLite every such column
                ' is TEXT. On MariaDB only names in LONG_TEXT_COLUMNS are TEXT. The name is
                ' wrapped in commas so that only whole names match, e.g. ",参数值," gives TEXT and
                ' 参数代码 gives VARCHAR(255).
                If IsMdb OrElse LONG_TEXT_COLUMNS.Contains("," & strColumn & ",") Then Return "TEXT"
                Return "VARCHAR(255)"
        End Select
    End Function

    '列定义 → (列名, 数据库类型和定义的缺省值)
    Private Function SqlColumns(ByVal strDefine As String) As List(Of String())
        ' The definition is parsed by building a throw-away clsTDataTable with no table name and
        ' reading its DataColumns. Names, .NET types and default values therefore follow the same
        ' rules as the typed DataSets. A DBNull default adds no DEFAULT clause; any other default
        ' is appended as CStr text.
        Return (From col As DataColumn In New clsTDataTable(Of DataRow)("", strDefine).Columns
                Select New String() {col.ColumnName, SqlType(col.ColumnName, col.DataType.Name) & If(IsDBNull(col.DefaultValue), "", " DEFAULT " & CStr(col.DefaultValue))}).ToList()
    End Function

    ''' <summary>
    ''' def is one row of mTableDefines. Key columns get NOT NULL and a PRIMARY KEY clause; a
    ''' composite key such as "参数代码,作用范围" gives PRIMARY KEY (`参数代码`,`作用范围`). Backtick quoting is
    ''' accepted by both databases, and the utf8mb4 charset is added only on MariaDB.
    ''' </summary>
    Private Function CreateTableSql(ByVal def() As String) As String
        ' RemoveEmptyEntries makes a key field of "" produce no key at all. List.Contains is
        ' case-sensitive, so a key name must be spelled exactly as in the column definition to get
        ' NOT NULL.
        Dim lstKey As New List(Of String)(def(2).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        Dim lstSql As New List(Of String)
        For Each col() As String In SqlColumns(def(1))
            lstSql.Add("`" & col(0) & "` " & col(1) & If(lstKey.Contains(col(0)), " NOT NULL", ""))
        Next
        If lstKey.Count > 0 Then lstSql.Add("PRIMARY KEY (`" & String.Join("`,`", lstKey) & "`)")
        Return "CREATE TABLE `" & def(0) & "` (" & String.Join(", ", lstSql) & ")" & If(IsMdb, "", " DEFAULT CHARSET=utf8mb4")
    End Function

    '数据库中已有的表(bView = False)或视图的名称
    Private Function GetDbObjects(ByVal bView As Boolean) As HashSet(Of String)
        Dim dt As DataTable
        ' SQLite lists objects in sqlite_master. MariaDB lists those of the current schema in
        ' information_schema.tables. The type string is bound as @p0.
        If IsMdb Then
            dt = sData.GetDataTable("select name from sqlite_master where type=@p0", If(bView, "view", "table"))
        Else
            dt = sData.GetDataTable("select table_name from information_schema.tables where table_schema=database() and table_type=@p0", If(bView, "VIEW", "BASE TABLE"))
        End If
        ' Names compare case-insensitively, so a server table named hyxx counts as the definition
        ' HYXX.
        Dim lst As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            lst.Add(CStr(row(0)))
        Next
        Return lst
    End Function

    Private Shared Function GetTableDefine(ByVal strTable As String) As String()
        ' Returns Nothing when no definition has this name (case-insensitive).
        Return Array.Find(mTableDefines, Function(def) String.Equals(def(0), strTable, StringComparison.OrdinalIgnoreCase))
    End Function

    '建立没有的表, 给已有的表补上没有的列; 返回执行的DDL条数
    Private Function CreateOrAlterTable(ByVal def() As String, ByVal lstTables As HashSet(Of String)) As Integer
        ' A missing table is created whole and counts as one DDL statement. Nothing else is done
        ' to it in the same call.
        If Not lstTables.Contains(def(0)) Then
            sData.ExecuteSql(CreateTableSql(def))
            Return 1
        End If
        Dim iCount As Integer = 0
        ' "where 1=0" returns no rows but still yields the existing column set, so the table's
        ' data is never read.
        Dim dtHave As DataTable = sData.GetDataTable("select * from `" & def(0) & "` where 1=0")
        ' Columns are only ever added, never dropped or retyped. Added columns get no NOT NULL,
        ' even when they are key columns.
        For Each col() As String In SqlColumns(def(1))
            If Not dtHave.Columns.Contains(col(0)) Then
                sData.ExecuteSql("ALTER TABLE `" & def(0) & "` ADD COLUMN `" & col(0) & "` " & col(1))
                iCount += 1
            End If
        Next
        Return iCount
    End Function

    Private Function CreateOrAlterTable(ByVal strTable As String) As Integer
        Try
            ' Takes a fresh table list on every call. An unknown name makes GetTableDefine return
            ' Nothing, and def(0) then throws, which ends as -1.
            Return CreateOrAlterTable(GetTableDefine(strTable), GetDbObjects(False))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '定义中在数据库里没有的个数; 出错时当作全部没有
    Private Function CountMissing(ByVal lstDefines()() As String, ByVal bView As Boolean) As Integer
        Try
            Dim lstHave As HashSet(Of String) = GetDbObjects(bView)
            ' Counts definitions whose name is absent from the database.
            Return lstDefines.Count(Function(def) Not lstHave.Contains(def(0)))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ' A failed lookup counts every definition as missing, so a caller testing for 0 treats
            ' the error as an incomplete database.
            Return lstDefines.Length
        End Try
    End Function

#End Region

#Region "建立和检查"

    '按定义建立没有的表、补上没有的列; 返回执行的DDL条数, 出错-1
    Public Function CheckTableAndColumnsByDefine() As Integer
        Try
            ' One snapshot of existing tables serves the whole loop. An exception stops the loop
            ' at that table, and DDL already run stays, though the result is -1.
            Dim lstTables As HashSet(Of String) = GetDbObjects(False)
            Dim iCount As Integer = 0
            For Each def() As String In mTableDefines
                iCount += CreateOrAlterTable(def, lstTables)
            Next
            Return iCount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '定义的表中缺少的个数, 0 = 完整
    Public Function CheckTableMissingByDefine() As Integer
        ' Compares only table names; missing columns are not counted here.
        Return CountMissing(mTableDefines, False)
    End Function

    '定义的视图中缺少的个数, 0 = 完整
    Public Function CheckViewMissingByDefine() As Integer
        Return CountMissing(mViewDefines, True)
    End Function

    '重建全部定义的视图; 返回视图个数, 出错-1
    Public Function CreateOrAlterView() As Integer
        Try
            ' Each view is dropped and recreated so that a changed query takes effect.
            ' VW_SPXX_SPCG reads 商品采购 and 商品信息.
            For Each def() As String In mViewDefines
                sData.ExecuteSql("DROP VIEW IF EXISTS `" & def(0) & "`")
                sData.ExecuteSql("CREATE VIEW `" & def(0) & "` AS " & def(1))
            Next
            Return mViewDefines.Length
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '建立定义的索引(已有的不变); 返回个数, 出错-1
    Public Function CreateTableIndex() As Integer
        Try
            For Each def() As String In mIndexDefines
                ' IF NOT EXISTS leaves existing indexes alone. The return value is the number of
                ' definitions, not the number newly built.
                sData.ExecuteSql("CREATE INDEX IF NOT EXISTS `" & def(0) & "` ON `" & def(1) & "` (`" & def(2) & "`)")
            Next
            Return mIndexDefines.Length
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '删除定义的索引(升级表结构之前); 返回删除语句的条数, 出错-1
    Public Function DropTableIndex() As Integer
        Try
            ' Indexes on tables that do not exist are skipped.
            Dim lstTables As HashSet(Of String) = GetDbObjects(False)
            Dim iCount As Integer = 0
            For Each def() As String In mIndexDefines
                If lstTables.Contains(def(1)) Then
                    ' SQLite index names are schema-wide, so DROP INDEX takes no table. MariaDB
                    ' needs ON `table`. The count includes statements for indexes that were
                    ' already absent.
                    sData.ExecuteSql("DROP INDEX IF EXISTS `" & def(0) & "`" & If(IsMdb, "", " ON `" & def(1) & "`"))
                    iCount += 1
                End If
            Next
            Return iCount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '新数据库必备的行: 参数表的必备项目(由clsTCsb.UpdateCsbDefaultValue定义, 如商品类别'零称类')和空字典表的行(mDictRows); 返回插入的行数, 出错-1
    Public Function InitTableData() As Integer
        Try
            Dim csb As New clsTCsb
            ' clsTCsb works on the same connection and database type, so its default rows go to
            ' the same database.
            csb.init(mDbType, sData, Nothing)
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            For Each def() As String In mDictRows
                ' A dictionary table that already has any row is skipped entirely, so existing
                ' entries are never merged with mDictRows.
                If CInt(sData.ExecuteScalar("select count(*) from `" & def(0) & "`")) > 0 Then Continue For
                ' Parameters @p0… follow the table's column order. For example, "11,中国,北京,北京"
                ' binds CITY_ID, COUNTRY, PROVINCE and CITY in that order. A value therefore
                ' cannot contain a comma.
                Dim strInsert As String = InsertSqlOf(def(0), ColsOf(GetTableDefine(def(0))(1)))
                For Each strRow As String In def.Skip(1)
                    lstSql.Add(strInsert)
                    lstArgs.Add(strRow.Split(","c))
                Next
            Next
            ' All dictionary inserts run in one ExecuteSqlTran. The result adds the parameter rows
            ' reported by UpdateCsbDefaultValue.
            Return csb.UpdateCsbDefaultValue() + If(lstSql.Count = 0, 0, sData.ExecuteSqlTran(lstSql, lstArgs))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 把数据库复原成新数据库: iGrade 1 清空业务记录(销售、采购、进货、库存、盘点、调价、积分、待上传SQL),
    ''' 2 再清空商品、会员、联系人、权限、供货商和代码表; 设置和字典保留。然后补上必备的行。
    ''' 返回清空的表数, 出错-1。
    ''' </summary>
    Public Function InitDatabase(ByVal iGrade As Integer) As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            For Each def() As String In mTableDefines
                ' A level of 0 is never cleared. Level 1 is cleared for iGrade >= 1 and level 2
                ' for iGrade >= 2, so iGrade 1 keeps 商品信息 and HYXX but empties 商品采购. Any iGrade of
                ' 3 or more acts like 2.
                Dim iLevel As Integer = CInt(def(3))
                If iLevel > 0 AndAlso iLevel <= iGrade Then
                    lstSql.Add("delete from `" & def(0) & "`")
                    lstArgs.Add(Nothing)
                End If
            Next
            ' An iGrade of 0 or less deletes nothing and skips InitTableData.
            If lstSql.Count = 0 Then Return 0
            ' All deletes go in one transaction call, with Nothing as the arguments of each
            ' statement.
            sData.ExecuteSqlTran(lstSql, lstArgs)
            ' The result of InitTableData is ignored; its errors are traced inside it and do not
            ' change the returned count.
            InitTableData()
            Return lstSql.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '编码升级: MariaDB上不是utf8mb4的表转换成utf8mb4(SQLite总是UTF-8); 返回转换的表数, 出错-1
    Public Function UpdateTableSchema() As Integer
        Try
            ' SQLite has nothing to convert.
            If IsMdb Then Return 0
            Dim iCount As Integer = 0
            For Each row As DataRow In sData.GetDataTable("select table_name from information_schema.tables where table_schema=database() " & _
                                                          "and table_type='BASE TABLE' and table_collation not like 'utf8mb4%'").Rows
                ' Only tables that have a definition here are converted; other tables in the
                ' schema are left unchanged.
                If GetTableDefine(CStr(row(0))) IsNot Nothing Then
                    ' CONVERT TO CHARACTER SET also re-encodes the data already stored.
                    sData.ExecuteSql("ALTER TABLE `" & CStr(row(0)) & "` CONVERT TO CHARACTER SET utf8mb4")
                    iCount += 1
                End If
            Next
            Return iCount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

#End Region

#Region "单个表的建立或升级(返回执行的DDL条数, 出错-1)"

    ''' <summary>
    ''' Each wrapper below passes a name that must match mTableDefines. Each one takes its own fresh
    ''' table list.
    ''' </summary>
    Public Function CreateOrAlterTablePdxx() As Integer
        Return CreateOrAlterTable("PDXX")
    End Function

    Public Function CreateOrAlterTableHyxx() As Integer
        Return CreateOrAlterTable("HYXX")
    End Function

    Public Function CreateOrAlterTableHyJf() As Integer
        Return CreateOrAlterTable("HYJF")
    End Function

    Public Function CreateOrAlterTableCnCity() As Integer
        Return CreateOrAlterTable("CNCITY")
    End Function

    Public Function CreateOrAlterTableDictBusi() As Integer
        Return CreateOrAlterTable("DICTBUSI")
    End Function

    Public Function CreateOrAlterTableDictSplb() As Integer
        Return CreateOrAlterTable("DICTSPLB")
    End Function

    Public Function CreateOrAlterTableSupplier() As Integer
        Return CreateOrAlterTable("SUPPLIER")
    End Function

    Public Function CreateOrAlterTableVVInfo() As Integer
        Return CreateOrAlterTable("VVINFO")
    End Function

    Public Function CreateOrAlterTableVVRight() As Integer
        Return CreateOrAlterTable("VVRIGHT")
    End Function

    Public Function CreateOrAlterTableDbSql() As Integer
        Return CreateOrAlterTable("DBSQL")
    End Function

    Public Function CreateOrAlterTableSpcg() As Integer
        Return CreateOrAlterTable("商品采购")
    End Function

#End Region

End Class
