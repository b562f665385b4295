Imports PCLASS_B001.pub
Imports PCLASS_C001.pub

'The rules the jobs rest on: cipher, operation IDs, trace files, mail failure text, given SQL forms
Public Class PclassTests

    <Fact>
    Public Sub CipherRoundTripAndLike()
        Dim sEncry As New clsTCryptStr
        ' The name mixes a quote, a double quote, %, _, a backslash, CRLF and Chinese text, so the
        ' cipher must carry SQL and LIKE special characters.
        Dim strName As String = "青岛啤酒'500ml"" 100%_\" & vbCrLf & "第二行"
        Dim strEnc As String = sEncry.EncryptString(strName)
        Assert.Equal(strName, sEncry.DecryptString(strEnc))
        ' Encrypted text holds no single quote, so the inserts below can put it straight into SQL
        ' literals.
        Assert.DoesNotContain("'", strEnc)
        ' Encryption is deterministic: the same input gives the same output, which searching
        ' encrypted columns relies on.
        Assert.Equal(strEnc, sEncry.EncryptString(strName))
        Dim db As clsTDb = NewDb("sqlite")
        db.ExecuteSql("create table 商品信息 (商品名称 varchar(255))")
        For Each strRow As String In {strName, "燕京啤酒", "可乐"}
            db.ExecuteSql("insert into 商品信息 values ('" & sEncry.EncryptString(strRow) & "')")
        Next
        ' The encrypted 啤酒 is expected inside both encrypted beer names, and the encrypted 0ml"
        ' only inside the first.
        Assert.Equal(2L, db.ExecuteScalar("select count(*) from 商品信息 where 商品名称 like '%" & sEncry.EncryptString("啤酒") & "%'"))
        Assert.Equal(1L, db.ExecuteScalar("select count(*) from 商品信息 where 商品名称 like '%" & sEncry.EncryptString("0ml""") & "%'"))
    End Sub

    <Fact>
    Public Sub CzidSortsByTimeAndIsUnique()
        Dim sComm As New clsTComm
        Dim lstId As New List(Of String)
        For i As Integer = 0 To 4999
            ' Even indices call GetCZID with the prefix alone and odd ones also pass i; 5000 IDs
            ' in all.
            lstId.Add(If(i Mod 2 = 0, sComm.GetCZID("XSD"), sComm.GetCZID("XSD", i)))
        Next
        ' Each ID is at least 18 characters, keeps the prefix and has no character that is invalid
        ' in a file name.
        Assert.All(lstId, Sub(s) Assert.True(s.Length >= 18 AndAlso s.StartsWith("XSD") AndAlso s.IndexOfAny(Path.GetInvalidFileNameChars()) < 0, s))
        Assert.Equal(lstId.Count, lstId.Distinct().Count())
        ' The order of creation must equal the ordinal sort order, so the IDs sort by time.
        Assert.Equal(lstId, lstId.OrderBy(Function(s) s, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub TraceErrorGoesToBothLogs()
        ' A Guid makes the marker unique, so the last line that contains it belongs to this run.
        Dim strMark As String = "trace-" & Guid.NewGuid().ToString
        TraceError(New ApplicationException(strMark))
        Dim strDay As String = Now.ToString("yyyyMMdd")
        ' The trace file is named by the current day, yyyyMMdd; the error log of the same day sits
        ' in the same folder.
        Assert.Equal("TraceLog_" & strDay & ".txt", Path.GetFileName(mTraceFile))
        Dim strTrace As String = File.ReadAllLines(mTraceFile).Last(Function(s) s.Contains(strMark))
        Assert.Contains("Error", strTrace)
        Assert.Contains(strMark, File.ReadAllText(Path.Combine(Path.GetDirectoryName(mTraceFile), "ErrorLog_" & strDay & ".txt")))
    End Sub

    '给定SQL的写法: len(, top N, #date# (Access) 在SQLite上
    <Fact>
    Public Sub MdbRunsGivenSql()
        Assert.Equal(2L, RunGivenSql(NewDb("sqlite"), "d >= #2024-02-01#"))
    End Sub

    '给定SQL的写法: len(, top N, getdate()-N (SQL Server) 在MariaDB上
    <Fact>
    Public Sub SqlRunsGivenSql()
        Assert.Equal(2L, RunGivenSql(NewDb("mariadb"), "d >= getdate()-30"))
    End Sub

    '三行: 一行旧日期, 两行新日期; 返回按日期条件的行数, 并检查len(和top
    Private Shared Function RunGivenSql(ByVal db As clsTDb, ByVal strDateFilter As String) As Long
        db.ExecuteSql("create table t (id int, name varchar(20), d datetime)")
        ' Row 1 is dated 2024-01-01 and rows 2 and 3 yesterday, so each date filter must count 2.
        db.ExecuteSql("insert into t values (1, 'abc', @p0), (2, 'abcd', @p1), (3, '商品名', @p1)", New Date(2024, 1, 1), Now.AddDays(-1))
        ' len(name) = 3 matches abc (id 1) and 商品名 (id 3), counting Chinese characters, not bytes;
        ' order by id desc with top 1 gives 商品名.
        Assert.Equal("商品名", db.ExecuteScalar("select top 1 name from t where len(name) = 3 order by id desc"))
        Return Convert.ToInt64(db.ExecuteScalar("select count(*) from t where " & strDateFilter))
    End Function
End Class

'SendMail tries port 25: in the collection "biz", so that no test's SMTP server listens there meanwhile
<Collection("biz")>
Public Class MailTests
    <Fact>
    Public Sub SendMailFailureText()
        Dim sMail As New clsTMail
        ' Without InitMail, SendMail is expected to return the failure text rather than throw.
        Assert.Contains("发送失败", sMail.SendMail("a@shop.example", "s", "b"))
        sMail.InitMail("127.0.0.1", "user", "pwd", "0")
        Dim strFile As String = Path.Combine(NewDir("mail"), "a.txt")
        File.WriteAllText(strFile, "a")
        ' After InitMail, a missing attachment among the attachments also gives the failure text.
        Assert.Contains("发送失败", sMail.SendMail("a@shop.example", "s", "b", "", "/no/such/file", strFile))
        ' The attachment is written again after the send, so the send must not leave the file
        ' locked.
        File.WriteAllText(strFile, "again")
    End Sub
End Class
