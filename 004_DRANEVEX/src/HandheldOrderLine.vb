' Represents one line of a handheld stock order, loaded from HandheldStockOrderLines through the
' ObjectBase FetchMe/ClearMe/DeleteMe overrides. Loading stores only the article, size/color and
' parent IDs. The matching Article, SizeColor and HandheldOrder objects are created on first
' access, and objects already created get the new IDs on each later fetch. Lines can be fetched
' one by one or filled in a loop from a parent's shared reader, and they can be deleted. Saving is
' refused.
Imports PELLANOR
Imports PELLANOR.Database
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Article.ArticleNo,Description,Count", "ID")> _
Public Class HandheldOrderLine
    Inherits ObjectBase
    Implements IChild

#Region " Constructors "
    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' ID 0, or an ID with no matching row, falls back to Init. Otherwise the fields come
    ''' straight from FetchMe.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "HandheldStockOrderLineID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub
    ''' <summary>
    ''' The parent must be a HandheldOrder, or CType throws InvalidCastException; storing it
    ''' means HandheldOrder won't load it again by ID.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        mParent = CType(Parent, HandheldOrder)
        MyBase.Init()
    End Sub
#End Region

#Region " Public Members "
    <ALTALIOAttribute(PropertyType.AsObject, "", 100, "Vare")> _
    Public ReadOnly Property Article() As Article
        Get
            ' Built from mArticleID on first access. FetchMe later only updates this object's
            ' ID and does not replace it.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AsString, "", 150, "Beskrivelse")> _
    Public ReadOnly Property Description() As String
        Get
            ' Shows just the article name when no size/color is set, either on the cached
            ' object or as a stored ID. For example, with mSizeColorID 0 and no SizeColor
            ' created yet, only the article name is shown. Otherwise the name is joined with a
            ' space to SizeColor.ToString, which creates the SizeColor if needed.
            If (mSizeColor Is Nothing OrElse mSizeColor.ID <= 0) AndAlso mSizeColorID <= 0 Then
                Return Article.Name
            End If
            Return String.Concat(Article.Name, " ", SizeColor.ToString)
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AsObject, "", 100, "Farge/Størrelse")> _
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            If mSizeColor Is Nothing Then
                mSizeColor = New SizeColor(mSizeColorID)
                mSizeColor.SetDenyCreate(True)
            End If
            Return mSizeColor
        End Get
    End Property

    ''' <summary>Antall stk</summary>
    <ALTALIOAttribute(PropertyType.AsString, "", 60, "Antall")> _
    Public ReadOnly Property Count() As Decimal
        Get
            Return mCount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AsString, "", 60, "Registrert-tid")> _
    Public ReadOnly Property DateTime() As System.DateTime
        Get
            Return mDateTime
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AsObject, "", 100, "Håndholdt ordre")> _
    Public ReadOnly Property HandheldOrder() As HandheldOrder
        Get
            ' Loaded by mParentID when the line was not built with a parent.
            If mParent Is Nothing Then
                mParent = New HandheldOrder(mParentID)
            End If
            Return mParent
        End Get
    End Property
#End Region

#Region " Friend Members "
#End Region

#Region " Overridables "
    ''' <summary>
    ''' Uses the shared SqlCon, opening it if needed and always closing it in Finally.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim SqlCommand As SqlCommand = SqlCon.CreateCommand
        SqlCommand.Parameters.AddWithValue("HandheldStockOrderLineID", mID)
        SqlCommand.CommandText = "Delete from HandheldStockOrderLines where HandheldStockOrderLineID=@HandheldStockOrderLineID"

        Try
            SqlCommand.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException
            ' naming this line and the referencing table, while every other SQL error is
            ' rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Description, GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Without a reader, this builds the query with Filter appended as raw SQL text. It opens
    ''' the reader with CloseConnection, so closing the reader also closes SqlCon. When a reader
    ''' is passed in, one more row is read from it.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            'må først lese inn data
            Dim SqlCommand As SqlCommand = SqlCon.CreateCommand
            SqlCommand.CommandText = "Select [HandheldStockOrderLineId], [HandheldStockOrderId], [ArticleId], [Count], [DateTime], [SizeColorId] from [HandheldStockOrderLines]"
            If Not Filter = "" Then
                SqlCommand.CommandText &= " where " & Filter
            End If

            'Open the database connection...
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            SqlReader = SqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            'Retrieve the field values...
            mID = SqlReader.GetInt32(0)
            If SqlReader.IsDBNull(1) Then mParentID = 0 Else mParentID = SqlReader.GetInt32(1)
            If SqlReader.IsDBNull(2) Then mArticleID = 0 Else mArticleID = SqlReader.GetInt32(2)
            If SqlReader.IsDBNull(3) Then mCount = 0 Else mCount = SqlReader.GetDecimal(3)
            ' A NULL timestamp becomes the current time instead of DateTime.MinValue.
            If SqlReader.IsDBNull(4) Then mDateTime = Now Else mDateTime = SqlReader.GetDateTime(4)
            If SqlReader.IsDBNull(5) Then mSizeColorID = 0 Else mSizeColorID = SqlReader.GetInt32(5)
            If CloseReader Then SqlReader.Close()

            ' Related objects that were already created are pointed at the new IDs, so they
            ' don't keep showing the previous row; ones not yet created pick the IDs up
            ' lazily.
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
            If Not mSizeColor Is Nothing Then mSizeColor.ID = mSizeColorID
            If Not mParent Is Nothing Then mParent.ID = mParentID

            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed when no row is left, even if CloseReader is False. A fill
            ' loop over a shared reader ends with it closed.
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overloads Function FetchMe(ByRef Reader As Object, ByVal Parent As ObjectBase, ByVal CloseReader As Boolean) As Boolean
        ' A parent that has not been saved (ID 0) returns False without querying, while a
        ' missing parent is an error.
        If Parent Is Nothing Then Throw New Exception("Ordrehode er ikke satt")
        If Parent.ID = 0 Then
            Return False
        End If
        Return FetchMe(Reader, "HandheldStockOrderId=" & Parent.ID, CloseReader)
    End Function


    Protected Overrides Sub InitMe()
        MyBase.mSqlId = "HandheldStockOrderLineId"
    End Sub
    ''' <summary>
    ''' Parent fields are kept, so a cleared line still belongs to its order. Cached article and
    ''' size/color objects are cleared rather than discarded.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mArticleID = 0
        mCount = 0
        mSizeColorID = 0
        mDateTime = Now
        If Not mSizeColor Is Nothing Then mSizeColor.Clear()
        If Not mArticle Is Nothing Then mArticle.Clear()
    End Sub
    ''' <summary>
    ''' Lines are read-only in this class; any save attempt is refused with a warning.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        Throw New WarningException("Kan ikke lagre håndholdt linjer")
    End Sub
#End Region

#Region " Private Members "
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    Private mParentID As Integer
    Private mParent As HandheldOrder
    Private mArticleID As Integer
    Private mArticle As Article
    Private mCount As Decimal
    Private mDateTime As System.DateTime
#End Region

#Region " IChild Members "

    ''' <summary>
    ''' Passes CloseReader False so the caller can keep reading later lines from the same
    ''' reader. The filter is only used when Reader is Nothing.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "HandheldStockOrderID=" & Parent.ID, False)
    End Function

#End Region

End Class
