''' <summary>
''' The program's typed DataSet: the tables the parts fill and show, each with typed rows that
''' NewRow gives.
''' </summary>
Partial Public Class PRIBENIXData
    Inherits DataSet

    ''' <summary>
    ''' A table whose NewRow gives its typed row TRow.
    ''' </summary>
    Public MustInherit Class TypedTable(Of TRow As DataRow)
        Inherits TypedTableBase(Of TRow)

        ''' <summary>
        ''' Columns are added in the order given, which sets their ordinals; each derived table
        ''' passes its full column set here.
        ''' </summary>
        Protected Sub New(ByVal Name As String, ByVal ParamArray Columns As DataColumn())
            TableName = Name
            Me.Columns.AddRange(Columns)
        End Sub

        ''' <summary>
        ''' Tells DataTable that its rows are TRow.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function

        ''' <summary>
        ''' NewRow ends here: TRow is built through its non-public constructor taking the
        ''' DataRowBuilder, which is why each row class below has a Friend one; a TRow without it
        ''' makes CreateInstance throw MissingMethodException.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(TRow), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {Builder}, Nothing), DataRow)
        End Function
    End Class

    ''' <summary>
    ''' One row per sound card: a Byte index, a description and a unique ID; rows come from
    ''' NewSoundCardsRow, but the table has no Add helper of its own.
    ''' </summary>
    Public Class SoundCardsDataTable
        Inherits TypedTable(Of SoundCardsRow)

        Public Sub New()
            ' Index is a Byte, so only 0 to 255 fit.
            MyBase.New("SoundCards", New DataColumn("Index", GetType(Byte)), New DataColumn("Description", GetType(String)), New DataColumn("UniqueID", GetType(String)))
        End Sub

        ''' <summary>
        ''' The row is detached: it joins the table only once the caller adds it to Rows.
        ''' </summary>
        Public Function NewSoundCardsRow() As SoundCardsRow
            Return CType(NewRow(), SoundCardsRow)
        End Function
    End Class

    Public Class SoundCardsRow
        Inherits DataRow

        Friend Sub New(ByVal Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub

        Public Property Index As Byte
            Get
                ' Field(Of Byte) throws InvalidCastException on DBNull, so reading Index before it
                ' is set fails; the string properties give Nothing instead.
                Return Field(Of Byte)("Index")
            End Get
            Set(ByVal Value As Byte)
                Me("Index") = Value
            End Set
        End Property

        Public Property Description As String
            Get
                Return Field(Of String)("Description")
            End Get
            Set(ByVal Value As String)
                Me("Description") = Value
            End Set
        End Property

        Public Property UniqueID As String
            Get
                Return Field(Of String)("UniqueID")
            End Get
            Set(ByVal Value As String)
                Me("UniqueID") = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' No typed helpers here: NewRow still yields a SpeakersRow through NewRowFromBuilder, which
    ''' callers cast.
    ''' </summary>
    Public Class SpeakersDataTable
        Inherits TypedTable(Of SpeakersRow)

        Public Sub New()
            MyBase.New("Speakers", New DataColumn("Description", GetType(String)))
        End Sub
    End Class

    Public Class SpeakersRow
        Inherits DataRow

        ''' <summary>
        ''' Friend, so outside the assembly these rows are made only through NewRow.
        ''' </summary>
        Friend Sub New(ByVal Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub

        Public Property Description As String
            Get
                Return Field(Of String)("Description")
            End Get
            Set(ByVal Value As String)
                Me("Description") = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The tracks of an audio CD, one row per track.
    ''' </summary>
    Public Class CDGrabberDataTable
        Inherits TypedTable(Of CDGrabberRow)

        Public Sub New()
            ' Track is a Byte and Duration a Short, so a duration above 32767 cannot be stored.
            MyBase.New("CDGrabber", New DataColumn("Icon", GetType(Byte())), New DataColumn("PlayTime", GetType(String)), New DataColumn("FileName", GetType(String)),
                New DataColumn("Track", GetType(Byte)), New DataColumn("Other", GetType(String)), New DataColumn("Duration", GetType(Short)),
                New DataColumn("FormatString", GetType(String)), New DataColumn("Location", GetType(String)))
        End Sub

        ''' <summary>
        ''' Gives a detached CDGrabberRow; AddCDGrabberRow puts it in the table.
        ''' </summary>
        Public Function NewCDGrabberRow() As CDGrabberRow
            Return CType(NewRow(), CDGrabberRow)
        End Function

        ''' <summary>
        ''' Rows.Add throws ArgumentException for a row already in this or another table, so each
        ''' row is added once.
        ''' </summary>
        Public Sub AddCDGrabberRow(ByVal Row As CDGrabberRow)
            Rows.Add(Row)
        End Sub
    End Class

    Public Class CDGrabberRow
        Inherits DataRow

        Friend Sub New(ByVal Builder As DataRowBuilder)
            MyBase.New(Builder)
        End Sub

        Public Property Icon As Byte()
            Get
                Return Field(Of Byte())("Icon")
            End Get
            Set(ByVal Value As Byte())
                ' Nothing becomes DBNull, so clearing the icon stores a null that the getter reads
                ' back as Nothing; CObj gives If one type, Object.
                Me("Icon") = If(Value, CObj(DBNull.Value))
            End Set
        End Property

        Public Property PlayTime As String
            Get
                Return Field(Of String)("PlayTime")
            End Get
            Set(ByVal Value As String)
                Me("PlayTime") = Value
            End Set
        End Property

        Public Property FileName As String
            Get
                Return Field(Of String)("FileName")
            End Get
            Set(ByVal Value As String)
                Me("FileName") = Value
            End Set
        End Property

        Public Property Track As Byte
            Get
                ' Like Index, Track and Duration throw on read until set.
                Return Field(Of Byte)("Track")
            End Get
            Set(ByVal Value As Byte)
                Me("Track") = Value
            End Set
        End Property

        Public Property Other As String
            Get
                Return Field(Of String)("Other")
            End Get
            Set(ByVal Value As String)
                Me("Other") = Value
            End Set
        End Property

        Public Property Duration As Short
            Get
                Return Field(Of Short)("Duration")
            End Get
            Set(ByVal Value As Short)
                Me("Duration") = Value
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return Field(Of String)("FormatString")
            End Get
            Set(ByVal Value As String)
                Me("FormatString") = Value
            End Set
        End Property

        Public Property Location As String
            Get
                Return Field(Of String)("Location")
            End Get
            Set(ByVal Value As String)
                Me("Location") = Value
            End Set
        End Property
    End Class
End Class
