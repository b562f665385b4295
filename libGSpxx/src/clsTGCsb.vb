''' <summary>
''' VV服务器上的全局定义、数据库连接定义和广告地址。
''' 未初始化、未连接或没有定义时返回 "" / False / 空列表, 不返回Nothing, 不抛出异常。
''' </summary>
Public Class clsTGCsb
    ''' <summary>
    ''' Nothing in this class reads or sets IsDbReady; the lookups decide readiness only from
    ''' sVVUser and its sDataVV.
    ''' </summary>
    Public IsDbReady As Boolean
    ''' <summary>
    ''' Stays Nothing until init is called, and every lookup then returns "" or an empty list
    ''' instead of failing.
    ''' </summary>
    Private sVVUser As clsTVVReg

    '可以重复调用
    Public Sub init(ByVal oVVUser As clsTVVReg)
        sVVUser = oVVUser
    End Sub

    Public Function GetRemoteGlobalDefine(ByVal strKey As String) As String
        Return GetDefine("select VALUE from GLOBALDEFINE where NAME=@p0", strKey)
    End Function

    '值为1或true时为True
    Public Function GetRemoteGlobalDefineBool(ByVal strKey As String) As Boolean
        Dim strValue As String = GetRemoteGlobalDefine(strKey).Trim()
        ' The value is trimmed before it is compared, so " TRUE " counts as True, while "yes", "2"
        ' or a missing key ("" after GetDefine) give False.
        Return strValue = "1" OrElse String.Equals(strValue, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    '返回加密后的连接字符串(如WSSMDB), 由调用者解密
    Public Function GetDbConnectDefine(ByVal strKey As String) As String
        Return GetDefine("select VALUE from DBCONNECTDEFINE where NAME=@p0", strKey)
    End Function

    '横向广告的网址
    Public Function GetAdsHorDefine() As ArrayList
        Return GetAds("HOR")
    End Function

    '纵向广告的网址
    Public Function GetAdsVerDefine() As ArrayList
        Return GetAds("VER")
    End Function

    Private Function GetDb() As clsTSql
        ' Returns Nothing rather than throwing, so GetDefine and GetAds can turn a missing
        ' connection into their empty results without going through the Catch.
        If sVVUser Is Nothing Then Return Nothing
        Return sVVUser.sDataVV
    End Function

    Private Function GetDefine(ByVal strSql As String, ByVal strKey As String) As String
        Try
            Dim db As clsTSql = GetDb()
            If db Is Nothing Then Return ""
            Dim oValue As Object = db.ExecuteScalar(strSql, strKey)
            ' A scalar of Nothing means no value, and it becomes "" to match the class's
            ' no-Nothing rule.
            If oValue Is Nothing Then Return ""
            Return CStr(oValue)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ""
        End Try
    End Function

    Private Function GetAds(ByVal strType As String) As ArrayList
        Dim lstAds As New ArrayList
        Try
            Dim db As clsTSql = GetDb()
            If db Is Nothing Then Return lstAds
            ' The URLs are ordered by SORTNO, so the list keeps that order; each URL is converted
            ' with CStr.
            For Each row As DataRow In db.GetDataTable("select URL from ADSDEFINE where ADTYPE=@p0 order by SORTNO", strType).Rows
                lstAds.Add(CStr(row(0)))
            Next
        Catch ex As Exception
            ' If a row fails partway through, the URLs added before it stay in the list and the
            ' caller gets a partly filled list.
            clsTTrace.TraceError(ex)
        End Try
        Return lstAds
    End Function
End Class
