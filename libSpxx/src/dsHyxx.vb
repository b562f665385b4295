''' <summary>
''' 类型化DataSet: 会员信息。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsHyxx
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsHyxx"
        Tables.Add(New HYXXDataTable)
    End Sub

    Public ReadOnly Property HYXX() As HYXXDataTable
        Get
            ' Tables(name) returns Nothing when no table has that name, and CType of Nothing to a
            ' class also gives Nothing. A mismatch between this name and the one HYXXDataTable
            ' passes to its base constructor therefore surfaces as a null reference in the caller,
            ' not as an error here.
            Return CType(Tables("HYXX"), HYXXDataTable)
        End Get
    End Property

    Public Class HYXXDataTable
        Inherits clsTDataTable(Of HYXXRow)
        ''' <summary>
        ''' Columns are listed comma-separated in order, and a colon adds a type name. Each typed
        ''' entry matches the type of the same-named row property below, e.g. SCORE:Decimal and the
        ''' Decimal SCORE property, so a type changed here must be changed in the property too.
        ''' </summary>
        Friend Const Define As String = "CZID,CZY,CARDTYPE,NAME,ID,IDCARD,MOBILE,MEMOINFO,ADDR,SCORE:Decimal,GRADE:Int32,USEDCOUNT:Int32,USEDSCORE:Decimal,STARTDATE:DateTime,ENDDATE:DateTime,USESTATE:Boolean"

        Public Sub New()
            MyBase.New("HYXX", Define)
        End Sub

        ''' <summary>
        ''' NewRow gives a detached row with this table's columns, and it is not in Rows until added
        ''' there. The cast succeeds only if the base table creates HYXXRow instances; otherwise it
        ''' throws InvalidCastException.
        ''' </summary>
        Public Function NewHYXXRow() As HYXXRow
            Return CType(NewRow(), HYXXRow)
        End Function
    End Class

    Public Class HYXXRow
        Inherits DataRow

        ''' <summary>
        ''' The constructor is Friend and takes a DataRowBuilder, so code outside this assembly
        ''' cannot build rows directly and gets them from NewHYXXRow.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property CZID() As String
            Get
                ' Convert.ToString turns a DBNull or Nothing cell into an empty string. Text
                ' properties like this one therefore never throw on a null cell, and they cannot
                ' tell null from "".
                Return Convert.ToString(Me("CZID"))
            End Get
            Set(ByVal value As String)
                Me("CZID") = value
            End Set
        End Property

        Public Property CZY() As String
            Get
                Return Convert.ToString(Me("CZY"))
            End Get
            Set(ByVal value As String)
                Me("CZY") = value
            End Set
        End Property

        Public Property CARDTYPE() As String
            Get
                Return Convert.ToString(Me("CARDTYPE"))
            End Get
            Set(ByVal value As String)
                Me("CARDTYPE") = value
            End Set
        End Property

        Public Property NAME() As String
            Get
                Return Convert.ToString(Me("NAME"))
            End Get
            Set(ByVal value As String)
                Me("NAME") = value
            End Set
        End Property

        Public Property ID() As String
            Get
                Return Convert.ToString(Me("ID"))
            End Get
            Set(ByVal value As String)
                Me("ID") = value
            End Set
        End Property

        Public Property IDCARD() As String
            Get
                Return Convert.ToString(Me("IDCARD"))
            End Get
            Set(ByVal value As String)
                Me("IDCARD") = value
            End Set
        End Property

        Public Property MOBILE() As String
            Get
                Return Convert.ToString(Me("MOBILE"))
            End Get
            Set(ByVal value As String)
                Me("MOBILE") = value
            End Set
        End Property

        Public Property MEMOINFO() As String
            Get
                Return Convert.ToString(Me("MEMOINFO"))
            End Get
            Set(ByVal value As String)
                Me("MEMOINFO") = value
            End Set
        End Property

        Public Property ADDR() As String
            Get
                Return Convert.ToString(Me("ADDR"))
            End Get
            Set(ByVal value As String)
                Me("ADDR") = value
            End Set
        End Property

        Public Property SCORE() As Decimal
            Get
                ' Unlike the text properties, the numeric, date and Boolean getters cast directly,
                ' so reading SCORE while its cell holds DBNull throws InvalidCastException.
                Return CType(Me("SCORE"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("SCORE") = value
            End Set
        End Property

        Public Property GRADE() As Integer
            Get
                Return CType(Me("GRADE"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("GRADE") = value
            End Set
        End Property

        Public Property USEDCOUNT() As Integer
            Get
                Return CType(Me("USEDCOUNT"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("USEDCOUNT") = value
            End Set
        End Property

        Public Property USEDSCORE() As Decimal
            Get
                Return CType(Me("USEDSCORE"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("USEDSCORE") = value
            End Set
        End Property

        Public Property STARTDATE() As DateTime
            Get
                ' STARTDATE and ENDDATE are read and written independently; nothing here checks
                ' that one comes before the other.
                Return CType(Me("STARTDATE"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("STARTDATE") = value
            End Set
        End Property

        Public Property ENDDATE() As DateTime
            Get
                Return CType(Me("ENDDATE"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("ENDDATE") = value
            End Set
        End Property

        Public Property USESTATE() As Boolean
            Get
                ' This row class has no IsNull helper for USESTATE, so a caller that may meet a
                ' null cell should test IsNull("USESTATE") before reading.
                Return CType(Me("USESTATE"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("USESTATE") = value
            End Set
        End Property
    End Class
End Class
