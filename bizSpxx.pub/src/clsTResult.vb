' Groups the result types that business methods return as single values. Every nested structure
' carries an integer iReturn and a message strReturn, plus fields for one screen or task. Because
' they are structures, they are copied on assignment. Their array, Hashtable and ArrayList fields
' are references, though, so copies share those objects. Fields left unset keep their defaults: 0,
' False, or Nothing for strings and reference fields.
Imports PCLASS_B001.pub

Public Class clsTResult

    ''' <summary>
    ''' The smallest result has only the code and the message; the other structures repeat these two
    ''' fields, since a VB structure cannot inherit from another.
    ''' </summary>
    Public Structure rltCommon
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure

    '商品信息-登录检查
    Public Structure rltLoginInfo
        Dim iReturn As Integer
        Dim strReturn As String
        ''' <summary>
        ''' The arrays and Hashtables in this structure stay Nothing until a caller assigns them, so
        ''' readers must check before indexing or looking up.
        ''' </summary>
        Dim strVVUserRange() As String
        Dim strVVUserID As String
        Dim strVVUserInfos As Hashtable
        Dim strVVCoRange() As String
        Dim strVVCoID As String
        Dim strVVCoInfos As Hashtable
        '单据图片颜色flag
        Dim bFrontChecked, bBackChecked, bFreChecked, bNorChecked, bVipChecked As Boolean
    End Structure

    '商品信息-用户注册
    Public Structure rltUserReg
        Dim iReturn As Integer
        Dim strReturn As String
        Dim strVVID As String
        Dim bSubmitEnable As Boolean
    End Structure

    '商品信息-升级
    Public Structure rltSoftReg
        Dim iReturn As Integer
        Dim strReturn As String
        Dim strFormText As String
        Dim bShowRegForm As Boolean
        Dim strEndDate As String
        Dim strNextEndDate As String
        ''' <summary>
        ''' Both names on this line are String.
        ''' </summary>
        Dim strSQM, strZCM As String
        Dim strPayMoney As String
    End Structure

    '商品信息-下载
    Public Structure rltDownFile
        Dim iReturn As Integer
        Dim strLocalFileName As String
        Dim strLocalPathFile As String
        Dim strlocalUpdatePath As String
        Dim strReturn As String
    End Structure

    Public Structure rltAppInfo

        Dim iReturn As Integer
        Dim strReturn As String
        Dim bShowRegForm As Boolean

        '数据库
        Dim strDbType As String
        Dim strDbServer As String
        Dim strDbConn As String

        '程序
        Dim strAppName As String
        Dim strVerType As String
        Dim sAppName As String
        Dim sVerType As String
        Dim sAppNameType As String

        '广告
        Dim lstHorAds As ArrayList
        Dim lstVerAds As ArrayList
        Dim strAdsPeriod As String

        '消息中心
        Dim sDefaultMailTo As String
        Dim bSendTrace As Boolean
        Dim bSendError As Boolean

        '升级
        Dim strProductVer As String

        '消息和聊天
        Dim iMsgCount As Integer
        Dim iTalkCount As Integer

        Dim strLocalAppPath As String
        Dim strUpdateWrichCAB As String

        Dim strDisk As String

        '软件注册
        Dim iSoftReg As Integer

    End Structure


    Public Structure rltSpxxBdjg
        Dim iReturn As Integer
        Dim strReturn As String
        Dim bDownloaded As Boolean
        Dim bShowAddSpxx As Boolean
    End Structure

    Public Structure rltSpxxDownload
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure

    '商品信息-价格
    Public Structure rltSpxxPos
        Dim iReturn As Integer
        Dim strReturn As String

        Dim strSaleStatus As String
        Dim bSaleStatus As Boolean

        Dim bShowSpxxSelect As Boolean
        Dim bShowSpxxPrice As Boolean
        Dim bDownloaded As Boolean

        ''' <summary>
        ''' The running sum here is a Decimal, while rltSpxxPosTj returns its sum and count as
        ''' strings.
        ''' </summary>
        Dim dSpSum As Decimal
        ''' <summary>
        ''' Both names on this line are Integer and start at 0.
        ''' </summary>
        Dim iSpSl, iCurrentRowIndex As Integer
    End Structure

    '商品信息-合计
    Public Structure rltSpxxPosTj
        Dim iReturn As Integer
        Dim strReturn As String
        Dim strSpSum As String
        Dim strSpCount As String
    End Structure

    Public Structure rltSpxxPosSave
        Dim iReturn As Integer
        Dim strReturn As String
        Dim bPrintBig, bPrintSmall As Boolean
    End Structure
    Public Structure rltSpxxSpxx
        Dim iReturn As Integer
        Dim strReturn As String
        ''' <summary>
        ''' A single As String types every name in the list. rltSpbsSpxx has the same fields without
        ''' strYssj, and rltSpcgSpxx also drops strKcsl.
        ''' </summary>
        Dim strSpmc, strSpjm, strSptm, strCkjj, strSpdw, strScjj, strSccs, strKcsl, strYssj As String
    End Structure
    Public Structure rltSpbsSpxx
        Dim iReturn As Integer
        Dim strReturn As String
        Dim strSpmc, strSpjm, strSptm, strCkjj, strSpdw, strScjj, strSccs, strKcsl As String
    End Structure
    Public Structure rltSpcgSpxx
        Dim iReturn As Integer
        Dim strReturn As String
        Dim strSpmc, strSpjm, strSptm, strCkjj, strSpdw, strScjj, strSccs As String
    End Structure
    Public Structure rltHyxxHyxx
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure
    Public Structure rltHyxxHyjf
        Dim iReturn As Integer
        Dim strReturn As String, strRowCount As String
    End Structure
    Public Structure rltPdxxPd
        Dim iReturn As Integer
        Dim strReturn As String, strRowCount As String
        ''' <summary>
        ''' The loss and money figures are kept as strings, not numbers.
        ''' </summary>
        Dim strLossCount As String, strLossMoney As String, strBookMoney As String
    End Structure
    Public Structure rltSpcgSpcg
        Dim iReturn As Integer
        ''' <summary>
        ''' All four names are String, including the row and money totals.
        ''' </summary>
        Dim strReturn As String, strRowCount As String, strRowSum As String, strMoneySum As String
        Dim strSumPrice As String
    End Structure
    Public Structure rltSpbsSave
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure

    Public Structure rltMailSend
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure
    Public Structure rltDbDataDeal
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure
    Public Structure rltDmailSpxx
        Dim iReturn As Integer
        Dim strReturn As String
        Dim strRowCount As String
    End Structure
    Public Structure rltSmsSend
        Dim iReturn As Integer
        Dim strReturn As String
    End Structure


End Class
