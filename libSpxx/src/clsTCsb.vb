''' <summary>
''' 参数表(代码表)和全局参数(设置)。设置按作用范围保存: 全门市(全部)、本机(ComputerName)、
''' 当前用户(RedBuildCurrentUser, 以gVvId区分)。登录的缺省值和缓存的用户资料也作为本机设置保存。
''' 读取时没有该设置或出错都返回""。
''' </summary>
Public Class clsTCsb
    ''' <summary>
    ''' The VV company ID of the current login; this class only stores it.
    ''' </summary>
    Public gVvCoId As String = ""
    ''' <summary>
    ''' Becomes part of the 作用范围 text for RedBuildCurrentUser, so it must be set before user-range
    ''' settings are read or written.
    ''' </summary>
    Public gVvId As String = ""
    Private mDbType As EnumDbType
    ''' <summary>
    ''' TryCast gives Nothing when dataMe is not a clsTDb; each database call then throws and ends
    ''' in the method's Catch ("" or -1).
    ''' </summary>
    Private sData As clsTDb
    ''' <summary>
    ''' Lets only one thread at a time run InsertGlobalParaMemo's count-then-write through this
    ''' instance.
    ''' </summary>
    Private ReadOnly mLock As New Object

    '作用范围: 同一范围的名称取相同的值
    Public Enum EffectRange
        全部 = 0
        ''' <summary>
        ''' Every name set to 0 maps to the same scope "全部"; only the names equal to 1 (本机) and
        ''' RedBuildCurrentUser (2) differ, so 所有用户 actually means this computer.
        ''' </summary>
        All = 0
        本门市 = 0
        Local = 0
        Common = 0
        RedBuildAllUser = 0
        AllUserEftRange = 0
        Soft = 0
        [Global] = 0
        ComputerName = 1
        所有用户 = 1
        RedBuildCurrentUser = 2
    End Enum

    Private Const SPLB_TYPENAME As String = "商品类别"
    Private Const USER_RANGE As String = "VVUserRange:"
    Private Const CO_RANGE As String = "VVCoRange:"
    Private Const USER_INFO As String = "VVUserInfo:"

    Public Sub init(ByVal dbType As EnumDbType, ByVal dataMe As Object, ByVal vvUser As libUser.clsTVVReg)
        mDbType = dbType
        sData = TryCast(dataMe, clsTDb)
    End Sub

    '作用范围在全局参数.作用范围中保存的文字
    Private Function RangeText(ByVal erIn As EffectRange) As String
        Select Case erIn
            Case EffectRange.ComputerName
                ' Example: on a computer named POS1 this gives "本机:POS1", so computers sharing one
                ' database keep separate rows.
                Return "本机:" & Environment.MachineName
            Case EffectRange.RedBuildCurrentUser
                ' When gVvId is "" this is just "用户:", one row shared by every session that has
                ' not set an ID.
                Return "用户:" & gVvId
            Case Else
                Return "全部"
        End Select
    End Function

#Region "全局参数"
    Public Function GetGlobalParaMemo(ByVal strParaCode As String, Optional ByVal erIn As EffectRange = EffectRange.All) As String
        Try
            ' A setting is found by the pair (参数代码, scope text); the same code in another scope is
            ' a separate row.
            Dim o As Object = sData.ExecuteScalar("select 参数值 from 全局参数 where 参数代码=@p0 and 作用范围=@p1", strParaCode, RangeText(erIn))
            If o Is Nothing Then Return ""
            Return CStr(o)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ""
        End Try
    End Function

    '没有则新增, 有则修改
    Public Function InsertGlobalParaMemo(ByVal strParaCode As String, ByVal strValue As String, Optional ByVal erIn As EffectRange = EffectRange.All) As Integer
        Try
            Dim strRange As String = RangeText(erIn)
            SyncLock mLock
                ' The existence check and the write happen inside the lock, so two threads using
                ' this object cannot both take the insert path.
                If CInt(sData.ExecuteScalar("select count(*) from 全局参数 where 参数代码=@p0 and 作用范围=@p1", strParaCode, strRange)) > 0 Then
                    ' Arguments are numbered by position, so @p2 (value) and @p3 (time) come after
                    ' the code and scope even though they come first in the SQL.
                    Return sData.ExecuteSql("update 全局参数 set 参数值=@p2, 操作时间=@p3 where 参数代码=@p0 and 作用范围=@p1", strParaCode, strRange, strValue, Now)
                End If
                Return sData.ExecuteSql("insert into 全局参数 (参数代码, 作用范围, 参数值, 操作时间) values (@p0, @p1, @p2, @p3)", strParaCode, strRange, strValue, Now)
            End SyncLock
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '本机范围内参数代码以strPrefix开头的设置: (去掉前缀的代码, 参数值)
    Private Function GetComputerParas(ByVal strPrefix As String) As DataTable
        ' Newest first by 操作时间, so the last user or company saved comes first in the arrays built
        ' from this table.
        Return sData.GetDataTable("select 参数代码, 参数值 from 全局参数 where 作用范围=@p0 and 参数代码 like @p1 order by 操作时间 desc, 参数代码", _
                                  RangeText(EffectRange.ComputerName), strPrefix & "%")
    End Function

    Private Function GetComputerParaKeys(ByVal strPrefix As String) As String()
        ' Removes the prefix, e.g. "VVUserRange:12345" becomes "12345".
        Return (From row As DataRow In GetComputerParas(strPrefix).Rows Select CStr(row(0)).Substring(strPrefix.Length)).ToArray()
    End Function
#End Region

#Region "登录缺省值"
    Public Function SetVVUserIdDefault(ByVal strVVUserId As String) As Integer
        ' Saves two rows: a history entry keyed by the ID and the single default; only the second
        ' write's result is returned.
        InsertGlobalParaMemo(USER_RANGE & strVVUserId, strVVUserId, EffectRange.ComputerName)
        Return InsertGlobalParaMemo("VVUserIdDefault", strVVUserId, EffectRange.ComputerName)
    End Function

    Public Function GetVVUserIdDefault() As String
        Return GetGlobalParaMemo("VVUserIdDefault", EffectRange.ComputerName)
    End Function

    Public Function SetVVCoIdDefault(ByVal strCoId As String) As Integer
        ' Same pattern as SetVVUserIdDefault: a VVCoRange history entry, then the default.
        InsertGlobalParaMemo(CO_RANGE & strCoId, strCoId, EffectRange.ComputerName)
        Return InsertGlobalParaMemo("VVCoIdDefault", strCoId, EffectRange.ComputerName)
    End Function

    Public Function GetVVCoIdDefault() As String
        Return GetGlobalParaMemo("VVCoIdDefault", EffectRange.ComputerName)
    End Function

    Public Function SetProgramTypeDefault(ByVal appType As EnumAppType) As Integer
        Return InsertGlobalParaMemo("ProgramTypeDefault", CInt(appType).ToString, EffectRange.ComputerName)
    End Function

    '没有保存过时为SSSM
    Public Function GetProgramTypeDefault() As EnumAppType
        Dim strType As String = GetGlobalParaMemo("ProgramTypeDefault", EffectRange.ComputerName)
        ' "" or any text that is not a number falls back to SSSM; CType does not check that the
        ' number is a defined EnumAppType value.
        If IsNumeric(strType) Then Return CType(CInt(strType), EnumAppType)
        Return EnumAppType.SSSM
    End Function

    '登录过的用户, 没有时为Nothing
    Public Function GetVVUserRange() As String()
        Try
            Dim strIds() As String = GetComputerParaKeys(USER_RANGE)
            ' An empty result becomes Nothing here, whereas GetVVCoRange returns an empty array,
            ' so callers must test for Nothing.
            If strIds.Length = 0 Then Return Nothing
            Return strIds
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    '登录过的企业, 没有时为空数组
    Public Function GetVVCoRange() As String()
        Try
            Return GetComputerParaKeys(CO_RANGE)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return New String() {}
        End Try
    End Function

    '用户ID → 加密的用户资料
    Public Function GetVVUserInfos() As Hashtable
        Dim ht As New Hashtable
        Try
            For Each row As DataRow In GetComputerParas(USER_INFO).Rows
                ' The key is the part after "VVUserInfo:"; assigning by key means a repeated ID
                ' keeps the last value read.
                ht(CStr(row(0)).Substring(USER_INFO.Length)) = CStr(row(1))
            Next
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return ht
    End Function

    Public Function SetNewVVUserInfo(ByVal strVVUserId As String, ByVal strUserInfo As String) As Integer
        Return InsertGlobalParaMemo(USER_INFO & strVVUserId, strUserInfo, EffectRange.ComputerName)
    End Function
#End Region

#Region "参数表"
    Public Function GetCsbFilterByTypeName(ByVal dsIn As dsCsb, ByVal strTypeName As String) As dsCsb
        Try
            ' Passing Nothing is allowed; a new dsCsb is created and returned.
            If dsIn Is Nothing Then dsIn = New dsCsb
            ' Clearing first keeps repeated calls from piling up rows of earlier types.
            dsIn.参数表.Clear()
            sData.FillDataSet(dsIn, "参数表", "select * from 参数表 where CS_TypeName=@p0 order by CS_ID", strTypeName)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return dsIn
    End Function

    '参数代码 → 参数名称
    Public Function GetCsbParaNameList(ByVal strTypeName As String, ByVal htIn As Hashtable) As Hashtable
        Try
            If htIn Is Nothing Then htIn = New Hashtable
            ' The caller's table is emptied, so it ends up holding only codes of strTypeName; a
            ' repeated code keeps the last name read.
            htIn.Clear()
            For Each row As DataRow In sData.GetDataTable("select CS_ParaCode, CS_ParaName from 参数表 where CS_TypeName=@p0", strTypeName).Rows
                htIn(Convert.ToString(row(0))) = Convert.ToString(row(1))
            Next
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return htIn
    End Function

    '新增一个商品类别
    Public Function InsertCsbSpLb(ByVal strParaCode As String, ByVal strParaName As String) As Integer
        Try
            ' The next CS_ID is computed inside the insert as max+1, or 1 when the table is empty;
            ' CS_TypeCode is always "1".
            Return sData.ExecuteSql("insert into 参数表 (CS_ID, CS_TypeCode, CS_TypeName, CS_ParaCode, CS_ParaName) " & _
                                    "select coalesce(max(CS_ID), 0) + 1, @p0, @p1, @p2, @p3 from 参数表", "1", SPLB_TYPENAME, strParaCode, strParaName)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '参数表的必备项目: 商品类别'零称类'
    Public Function UpdateCsbDefaultValue() As Integer
        ' Checks the names, not the codes, so a 零称类 category under any code stops the insert and
        ' returns 0; if the lookup fails the hashtable is empty and the insert runs.
        If GetCsbParaNameList(SPLB_TYPENAME, Nothing).ContainsValue("零称类") Then Return 0
        Return InsertCsbSpLb("9901", "零称类")
    End Function
#End Region

End Class
