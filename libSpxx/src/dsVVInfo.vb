''' <summary>
''' 类型化DataSet: 联系人(商家、好友)。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsVVInfo
    Inherits DataSet

    ''' <summary>
    ''' Adds a single VVINFODataTable; the VVINFO property below finds it again by the name "VVINFO"
    ''' that the table passes to its base constructor, so the two strings must stay equal.
    ''' </summary>
    Public Sub New()
        DataSetName = "dsVVInfo"
        Tables.Add(New VVINFODataTable)
    End Sub

    Public ReadOnly Property VVINFO() As VVINFODataTable
        Get
            ' A name lookup on Tables gives Nothing when no table of that name exists, and the
            ' cast then also yields Nothing instead of raising an error.
            Return CType(Tables("VVINFO"), VVINFODataTable)
        End Get
    End Property

    Public Class VVINFODataTable
        Inherits clsTDataTable(Of VVINFORow)
        ''' <summary>
        ''' Typed entries here must agree with the row properties below: VV_ID is read as Decimal,
        ''' the three IS_ entries as Integer and CRDATE as DateTime, while entries without a type
        ''' suffix are read back through Convert.ToString.
        ''' </summary>
        Friend Const Define As String = "VV_ID:Decimal,VV_NAME,VV_MAIL,VV_MOBILE,VV_TEL,CONT,CO_NAME,CO_ADDR,CO_WEB,CO_BANK,CO_BANKACCOUNT,CO_BUSI,CO_DUTY,IS_STORE:Int32:0,IS_PRODUCER:Int32:0,IS_SUPPLIER:Int32:0,CZY,CRDATE:DateTime"

        Public Sub New()
            MyBase.New("VVINFO", Define)
        End Sub

        Public Function NewVVINFORow() As VVINFORow
            ' NewRow only builds a detached row with the table's columns; it is not in Rows until
            ' a caller adds it, and the cast holds only while the base table creates VVINFORow
            ' instances.
            Return CType(NewRow(), VVINFORow)
        End Function

        Public Sub RemoveVVINFORow(ByVal row As VVINFORow)
            ' Rows.Remove deletes and accepts in one step, so the row leaves no Deleted state
            ' behind and an update that writes pending changes will not remove it from a database.
            Rows.Remove(row)
        End Sub
    End Class

    Public Class VVINFORow
        Inherits DataRow

        ''' <summary>
        ''' Friend and taking a DataRowBuilder, so rows are made only through the table, never with
        ''' New from outside this assembly.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property VV_ID() As Decimal
            Get
                ' CType of DBNull to Decimal throws InvalidCastException, so reading VV_ID of a
                ' fresh row before it is set fails; the string properties differ, since
                ' Convert.ToString turns DBNull into an empty string.
                Return CType(Me("VV_ID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("VV_ID") = value
            End Set
        End Property

        Public Property VV_NAME() As String
            Get
                Return Convert.ToString(Me("VV_NAME"))
            End Get
            Set(ByVal value As String)
                Me("VV_NAME") = value
            End Set
        End Property

        Public Property VV_MAIL() As String
            Get
                Return Convert.ToString(Me("VV_MAIL"))
            End Get
            Set(ByVal value As String)
                Me("VV_MAIL") = value
            End Set
        End Property

        Public Property VV_MOBILE() As String
            Get
                Return Convert.ToString(Me("VV_MOBILE"))
            End Get
            Set(ByVal value As String)
                Me("VV_MOBILE") = value
            End Set
        End Property

        Public Property VV_TEL() As String
            Get
                Return Convert.ToString(Me("VV_TEL"))
            End Get
            Set(ByVal value As String)
                Me("VV_TEL") = value
            End Set
        End Property

        Public Property CONT() As String
            Get
                Return Convert.ToString(Me("CONT"))
            End Get
            Set(ByVal value As String)
                Me("CONT") = value
            End Set
        End Property

        Public Property CO_NAME() As String
            Get
                Return Convert.ToString(Me("CO_NAME"))
            End Get
            Set(ByVal value As String)
                Me("CO_NAME") = value
            End Set
        End Property

        Public Property CO_ADDR() As String
            Get
                Return Convert.ToString(Me("CO_ADDR"))
            End Get
            Set(ByVal value As String)
                Me("CO_ADDR") = value
            End Set
        End Property

        Public Property CO_WEB() As String
            Get
                Return Convert.ToString(Me("CO_WEB"))
            End Get
            Set(ByVal value As String)
                Me("CO_WEB") = value
            End Set
        End Property

        Public Property CO_BANK() As String
            Get
                Return Convert.ToString(Me("CO_BANK"))
            End Get
            Set(ByVal value As String)
                Me("CO_BANK") = value
            End Set
        End Property

        Public Property CO_BANKACCOUNT() As String
            Get
                Return Convert.ToString(Me("CO_BANKACCOUNT"))
            End Get
            Set(ByVal value As String)
                Me("CO_BANKACCOUNT") = value
            End Set
        End Property

        Public Property CO_BUSI() As String
            Get
                Return Convert.ToString(Me("CO_BUSI"))
            End Get
            Set(ByVal value As String)
                Me("CO_BUSI") = value
            End Set
        End Property

        Public Property CO_DUTY() As String
            Get
                Return Convert.ToString(Me("CO_DUTY"))
            End Get
            Set(ByVal value As String)
                Me("CO_DUTY") = value
            End Set
        End Property

        Public Property IS_STORE() As Integer
            Get
                ' Same DBNull rule as VV_ID: the getter casts straight to Integer with no null
                ' test.
                Return CType(Me("IS_STORE"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("IS_STORE") = value
            End Set
        End Property

        Public Property IS_PRODUCER() As Integer
            Get
                Return CType(Me("IS_PRODUCER"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("IS_PRODUCER") = value
            End Set
        End Property

        Public Property IS_SUPPLIER() As Integer
            Get
                Return CType(Me("IS_SUPPLIER"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("IS_SUPPLIER") = value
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

        Public Property CRDATE() As DateTime
            Get
                ' No null test here either; a row whose CRDATE was never filled throws on read.
                Return CType(Me("CRDATE"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("CRDATE") = value
            End Set
        End Property
    End Class
End Class
