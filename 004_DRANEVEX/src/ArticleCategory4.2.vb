' Maps one row of ArticleCategories4, an ID and a Name, to an object that fetches, saves and
' deletes itself over the inherited SqlCon connection. Name is the only data. Every place that
' sets it reruns ValidateMe, which recomputes mError and the IsValid flag. SaveMe checks IsValid,
' chooses INSERT for an mID of 0 or UPDATE otherwise, and afterwards raises SharedSaved for all
' subscribers. Comparison and ToString both rely on Name.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Name", "Name", "Varekategori4", "Varekategorier4")>
Public Class ArticleCategory4
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Passing 0, or an ID whose row does not exist, ends in Init. The result is a blank category
    ''' that fails validation until a name is set.
    ''' </summary>
    Public Sub New(ID As Integer)
        If Not ID = 0 Then
            If FetchMe(CType(Nothing, SqlClient.SqlDataReader),
              "ArticleCategory4ID=" & ID, True) Then Return
        End If
        Init()
    End Sub


    Public Sub New(Name As String)
        Init()
        Me.Name = Name
    End Sub
#End Region


#Region "Properties that are saved automatically"
    Private mName As String
    <DRANEVEXAttribute(PropertyType.String, "", 100, "Varekat.4", 33, "Varekat. 4")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' The setter only notifies and revalidates when ChangeProperty returns True.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

#End Region ' Properties that are saved automatically

#Region "Validered"
    ''' <summary>
    ''' Holds the last validation message, or an empty string when valid. It feeds
    ''' IDataErrorInfo.Error and the SaveMe exception text.
    ''' </summary>
    Private mError As String

#End Region

#Region "Functions that implements the CRUD operations"
    Protected Overrides Sub DeleteMe()
        Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCom.Parameters.AddWithValue("ArticleCategory4ID", mID)
        SqlCom.CommandText = "Delete from ArticleCategories4 where ArticleCategory4ID=@ArticleCategory4ID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCom.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server raises 547 for constraint conflicts, typically when another table still
            ' references the category. That case surfaces as a WarningException naming the
            ' category and the referencing table parsed from the message, while other SQL errors
            ' are rethrown.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName,
                                           Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader supplied, the method queries ArticleCategories4 itself, adding Filter
    ''' verbatim after WHERE, and opens with CloseConnection so closing the reader releases SqlCon.
    ''' With a supplied reader, it consumes just the next row, which lets the caller keep reading
    ''' when CloseReader is False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.CommandText = "Select ArticleCategory4ID, Name from ArticleCategories4"
            If Filter <> "" Then SqlCom.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        Dim IDChanged As Boolean
        If SqlReader.Read Then
            ' OnIdChanged fires only if this row's key differs from the current mID.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            mName = IsNull(SqlReader.Item(1), "")

            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.LoadingSucces)
            SetIsChanged(False)
            ValidateMe()
            If IDChanged Then OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            ' If no row remains, the reader is closed whatever CloseReader says.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.Parameters.AddWithValue("Name", mName).Size = 50
            ' If mID is 0, the INSERT returns the new identity via OUTPUT and ChangeProperty
            ' stores it in mID. A nonzero mID updates the existing row instead.
            If mID = 0 Then
                SqlCom.CommandText = "Insert into ArticleCategories4 (Name) output inserted.ArticleCategory4ID Values (@Name)"
                ChangeProperty(mID, Convert.ToInt32(SqlCom.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCom.Parameters.AddWithValue("ArticleCategory4ID", mID)
                SqlCom.CommandText = "Update ArticleCategories4 set Name=@Name where ArticleCategory4ID=@ArticleCategory4ID"
                SqlCom.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If

        ' Any exception from a subscriber is caught and ignored, so saving always appears to
        ' succeed to the caller once the write is done.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Name must be non-empty. mError starts empty so a corrected name clears the earlier message.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = ""

        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleCategory4ID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ValidateMe()
    End Sub
#End Region ' Functions that implements the CRUD operations

#Region "Interface implementations"
    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Sorting uses culture-sensitive String.CompareTo on Name. A non-ArticleCategory4 argument
    ''' makes CType throw InvalidCastException.
    ''' </summary>
    Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return mName.CompareTo(CType(obj, ArticleCategory4).mName)
    End Function
#End Region


    Public Overrides Function ToString() As String
        Return mName
    End Function


    ''' <summary>
    ''' Because the event is Shared, a handler attached once receives saves from every
    ''' ArticleCategory4, with the saved object as sender.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Edit)
    End Sub
End Class
