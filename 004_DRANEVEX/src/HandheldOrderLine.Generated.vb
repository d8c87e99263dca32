' Represents one line of a handheld stock order, read from HandheldStockOrderLines; it can be
' loaded and deleted but not saved, because SaveMe always throws. FetchMe fills the fields from a
' reader row. It either opens that reader itself from a filter or is handed one by a parent
' through fill or the parent overload. Article, SizeColor and HandheldOrder are built lazily from
' the stored IDs, and after each later fetch any object that already exists is pointed at the new
' ID instead of being rebuilt. DeleteMe removes the row and turns a foreign-key conflict into a
' user-facing warning.
Option Explicit On
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClass("ID,Article.ArticleNo,Description,Count", "ID")>
Public Class HandheldOrderLine
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild
#Region "Members"
    ''' <summary>
    ''' Each ...ID field holds the key read from the row, and the matching object field stays
    ''' Nothing until its property is first read.
    ''' </summary>
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    Private mParentID As Integer
    Private mParent As HandheldOrder
    Private mArticleID As Integer
    Private mArticle As Article
    Private mCount As Decimal
    Private mDateTime As Date
#End Region
#Region "Properties"
    ''' <summary>
    ''' Vare
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Object, "", 100, "Vare")>
    Public ReadOnly Property Article As Article
        Get
            ' The Article is built once from mArticleID and then reused; a later FetchMe only
            ' updates its ID.
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
            End If
            Return mArticle
        End Get
    End Property
    ''' <summary>
    ''' Beskrivelse
    ''' </summary>
    <ALTALIOAttribute(PropertyType.[String], "", 150, "Beskrivelse")>
    Public ReadOnly Property Description As String
        Get
            ' A size/colour suffix is added when a loaded SizeColor has a positive ID or a
            ' positive ID was read. With mSizeColorID 0 and no object loaded, the result is just
            ' Article.Name. Reading SizeColor here creates that object.
            If (mSizeColor IsNot Nothing AndAlso mSizeColor.ID > 0) OrElse mSizeColorID > 0 Then
                Return Article.Name & " " & SizeColor.ToString()
            End If
            Return Article.Name
        End Get
    End Property
    ''' <summary>
    ''' Farge/Størrelse
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Object, "", 100, "Farge/Størrelse")>
    Public ReadOnly Property SizeColor As SizeColor
        Get
            ' Lazy creation, same pattern as Article.
            If mSizeColor Is Nothing Then
                mSizeColor = New SizeColor(mSizeColorID)
                mSizeColor.SetDenyCreate(True)
            End If
            Return mSizeColor
        End Get
    End Property
    ''' <summary>
    ''' Antall
    ''' </summary>
    <ALTALIOAttribute(PropertyType.[String], "", 60, "Antall")>
    Public ReadOnly Property Count As Decimal
        Get
            Return mCount
        End Get
    End Property
    ''' <summary>
    ''' Registrert-tid
    ''' </summary>
    <ALTALIOAttribute(PropertyType.[String], "", 60, "Registrert-tid")>
    Public ReadOnly Property [DateTime] As Date
        Get
            Return mDateTime
        End Get
    End Property
    ''' <summary>
    ''' Håndholdt ordre
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Object, "", 100, "Håndholdt ordre")>
    Public ReadOnly Property HandheldOrder As HandheldOrder
        Get
            ' The parent order is built from mParentID only when no parent was passed to the
            ' constructor; unlike the other two objects, SetDenyCreate is not called on it.
            If mParent Is Nothing Then
                mParent = New HandheldOrder(mParentID)
            End If
            Return mParent
        End Get
    End Property
#End Region
#Region "Methods"
    Protected Overrides Sub DeleteMe()
        ' Uses the base class connection. The Finally block closes it whether the delete succeeds
        ' or fails.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("HandheldStockOrderLineID", mID)
        SqlCmd.CommandText = "Delete from HandheldStockOrderLines where HandheldStockOrderLineID=@HandheldStockOrderLineID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It is rethrown as a WarningException
            ' naming this line's Description and the table parsed from the message. Any other
            ' SqlException is rethrown unchanged by the bare Throw.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Description, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' When no reader is supplied, the query is built with Filter appended verbatim after WHERE,
    ''' and the reader is opened with CloseConnection so that closing it also closes SqlCon. Columns
    ''' are read by ordinal 0 to 5 in the SELECT order.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select [HandheldStockOrderLineId], [HandheldStockOrderId], [ArticleId], [Count], [DateTime], [SizeColorId] from [HandheldStockOrderLines]"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Only one row is consumed per call. A caller that shares a reader and passes CloseReader
        ' False can call again to move on to the next line.
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            If SqlReader.IsDBNull(1) Then
                mParentID = 0
            Else
                mParentID = SqlReader.GetInt32(1)
            End If
            If SqlReader.IsDBNull(2) Then
                mArticleID = 0
            Else
                mArticleID = SqlReader.GetInt32(2)
            End If
            If SqlReader.IsDBNull(3) Then
                mCount = 0
            Else
                mCount = SqlReader.GetDecimal(3)
            End If
            ' A missing DateTime falls back to the current time rather than a fixed value.
            If SqlReader.IsDBNull(4) Then
                mDateTime = Now
            Else
                mDateTime = SqlReader.GetDateTime(4)
            End If
            If SqlReader.IsDBNull(5) Then
                mSizeColorID = 0
            Else
                mSizeColorID = SqlReader.GetInt32(5)
            End If

            If CloseReader Then SqlReader.Close()
            ' Child objects that already exist get the new ID instead of being replaced, so
            ' references handed out earlier stay valid.
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
            If mParent IsNot Nothing Then
                mParent.ID = mParentID
            End If
            ' Marks the object as loaded and unchanged before raising the ID and property
            ' notifications, with an empty property name for the latter.
            SetObjectState(IObjectBase.ObjectStateEnum.Loaded)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row left, the reader is closed even when CloseReader is False, so a shared
            ' reader ends here.
            SqlReader.Close()
            Return False
        End If
    End Function
    ''' <summary>
    ''' A missing parent is an error. A parent with ID 0 has no stored lines, so False is returned
    ''' without querying. Otherwise the lines are filtered by the parent's order ID.
    ''' </summary>
    Protected Overloads Function FetchMe(ByRef Reader As Object, ByVal Parent As ObjectBase, ByVal CloseReader As Boolean) As Boolean
        If Parent Is Nothing Then
            Throw New Exception("Ordrehode er ikke satt")
        End If
        If Parent.ID = 0 Then
            Return False
        End If
        Return FetchMe(Reader, "HandheldStockOrderId=" & Parent.ID, CloseReader)
    End Function
    Protected Overrides Sub InitMe()
        mSqlId = "HandheldStockOrderLineId"
    End Sub
    ''' <summary>
    ''' Clears the line's data but leaves mID and mParentID untouched; the date resets to the
    ''' current time.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mArticleID = 0
        mCount = 0
        mSizeColorID = 0
        mDateTime = Now
        If mSizeColor IsNot Nothing Then
            mSizeColor.Clear()
        End If
        If mArticle IsNot Nothing Then
            mArticle.Clear()
        End If
    End Sub
    Protected Overrides Sub SaveMe()
        Throw New WarningException("Kan ikke lagre håndholdt linjer")
    End Sub
    ''' <summary>
    ''' Passes CloseReader False so the caller keeps control of a shared reader. The filter is used
    ''' only when Reader is Nothing.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "HandheldStockOrderID=" & Parent.ID, False)
    End Function
    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' A nonzero ID that matches a row returns straight away as a loaded object. ID 0 or no match
    ''' falls through to Init, the same as the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID <> 0 Then
            If FetchMe(Nothing, "HandheldStockOrderLineID=" & ID, True) Then Return
        End If
        Init()
    End Sub
    ''' <summary>
    ''' Keeps the passed parent so that HandheldOrder returns it without looking it up again.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        mParent = Parent
        Init()
    End Sub
#End Region
End Class
