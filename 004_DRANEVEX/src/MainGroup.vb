' Represents one product category as a row in the MainGroups table, with its number, name,
' pick-list printing mode, department id and a list of alternatives that is created only when
' first read. FetchMe loads a row into the fields, either by running its own select or by reading
' the next row from a reader it is given. It then refreshes the department and alternatives if
' they are already loaded and resets state and validity. SaveMe accepts only a valid record: it
' inserts when mID is 0 and updates otherwise, then raises the shared SharedSaved event.
' ValidateMe alone rebuilds mError and validity; the Name setter, list validity events, FetchMe
' and ClearMe all call it.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Xml.Serialization


''' <summary>
''' Varegruppe 1. Alle varer har en varegruppe1.
''' </summary>
<ALTALIOClassAttribute("ID,Name,PickingListPrinterType,MainGroupNo,Alternatives,Department", "Name", "Varegruppe1", "Varegrupper1")>
Public Class MainGroup
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    ''' <summary>
    ''' Shared, so a handler added here hears saves from every MainGroup instance; it is raised
    ''' only at the end of a successful SaveMe.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mMainGroupNo As Integer
    Private mName As String
    Private mPickingListPrinterType As MainGroupPickingListPrinterType
    Private mDepartmentId As Integer
    ''' <summary>
    ''' Stays Nothing until Department is first read; until then mDepartmentId alone holds the
    ''' department.
    ''' </summary>
    Private mDepartment As Department
    ''' <summary>
    ''' Stays Nothing until Alternatives is read, and FetchMe, SaveMe, ValidateMe and ClearMe
    ''' all skip it while it is Nothing.
    ''' </summary>
    Private mAlternatives As SmartList(Of ArticleGroupAlternative)

    ''' <summary>
    ''' Denne må ha en toString pga bruk i andre kontroller som databinding eks. combomaingroup
    ''' </summary>
    Overrides Function ToString() As String
        Return mName
    End Function

#Region " Basic class code "
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or an ID with no matching row, leaves the object as a blank new record
        ' set up by Init.
        If ID = 0 OrElse Not FetchMe("MainGroupID=" & ID) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies only the value fields and does not call Init; the department object and
    ''' alternatives are not copied, so the copy rebuilds them from mDepartmentId and its own
    ''' list when read.
    ''' </summary>
    Public Sub New(ByVal Original As MainGroup)
        mSqlId = "MainGroupID"
        mError = String.Empty
        mIsValid = True

        mID = Original.mID
        mName = Original.mName
        mPickingListPrinterType = Original.mPickingListPrinterType
        mMainGroupNo = Original.mMainGroupNo
        mDepartmentId = Original.mDepartmentId
    End Sub
#End Region

#Region " Properties "
    <ALTALIOAttribute(PropertyType.TypeInt, FieldLength:=60, Alias:="Varegr.1 nr")>
    Public Property MainGroupNo As Integer
        Get
            Return mMainGroupNo
        End Get
        Set(ByVal value As Integer)
            ' Setting a number first looks for an existing row with that number; if one is
            ' found, the whole object becomes that record and the setter stores nothing
            ' itself. For example, with a row where MainGroupNo=12, setting 12 loads that row;
            ' with no such row and DenyCreate false, 12 is stored as a change.
            If mMainGroupNo = value Then Exit Property

            If value = 0 OrElse Not FetchMe("MainGroupNo=" & value) Then
                If value <> 0 AndAlso DenyCreate Then Throw New WarningException(GetClassName & " ikke funnet")
                ChangeProperty(mMainGroupNo, value)
                OnPropertyChange("MainGroupNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Navn
    ''' </summary>
    ''' <remarks>Unique og der for key</remarks>
    <ALTALIOAttribute(PropertyType.TypeString, FieldLength:=100, Alias:="Varegr.1 navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' The record is revalidated only when the value actually changed, since the name
            ' is the one field ValidateMe checks directly.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hvordan vareplukklisten skal skrives ut for kategorien
    ''' </summary>
    <ALTALIOAttribute(PropertyType.TypeString, FieldLength:=100, Alias:="Plukklisteskriver")>
    Public Property PickingListPrinterType() As MainGroupPickingListPrinterType
        Get
            Return mPickingListPrinterType
        End Get
        Set(ByVal Value As MainGroupPickingListPrinterType)
            If ChangeProperty(mPickingListPrinterType, Value) Then
                OnPropertyChange("PickingListPrinterType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.TypeReference, FieldLength:=100, Alias:="Avdeling")>
    Public ReadOnly Property Department() As Department
        Get
            If mDepartment Is Nothing Then
                ' On first read the department comes from the cache by the stored id, and
                ' IdChanged is subscribed so that switching to another department marks this
                ' record changed.
                mDepartment = Cache(Of Department).GetID(mDepartmentId)
                AddHandler mDepartment.IdChanged, AddressOf DepartmentChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.TypeObjectReference, FieldLength:=100, Alias:="Alternativer", Persistent:=False, [ReadOnly]:=True)>
    Public ReadOnly Property Alternatives As SmartList(Of ArticleGroupAlternative)
        Get
            If mAlternatives Is Nothing Then
                ' The list is created with this record as owner; its change and validity
                ' events are forwarded to this record below.
                mAlternatives = New SmartList(Of ArticleGroupAlternative)(Me)
                AddHandler mAlternatives.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mAlternatives.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mAlternatives
        End Get
    End Property
#End Region

#Region " Events "
    Protected Sub DepartmentChanged(Sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    Protected Sub ListIsChanged(sender As Object, e As IsChangedChangedEventArgs)
        ' Only a change to True is passed on, so the list becoming unchanged again never
        ' clears this record's changed state.
        If e.NewState Then
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        End If
    End Sub

    Protected Sub ListIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
#End Region

#Region " Database routines "
    Protected Overrides Sub DeleteMe()
        ' The alternatives are marked deleted and AcceptChanges is called on them before the
        ' category's own delete runs.
        Alternatives.MarkItemsDeleted()
        Alternatives.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCommand As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCommand.Parameters.AddWithValue("MainGroupID", mID)
        SqlCommand.CommandText = "delete from MainGroups where MainGroupID=@MainGroupID"
        Try
            SqlCommand.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error; it is turned into a warning
            ' naming the category and the table parsed from the error text, while any other
            ' SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Closes the shared connection whether or not the delete succeeded.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader given, the filter text is appended as is after "where", and an empty
    ''' filter reads the first row of the whole table. With a reader given, only its next row is
    ''' consumed, and CloseReader False leaves it open for further rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        'Lag objektet fra db
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select MainGroupID, Name, PickingListPrinterType, MainGroupNo, DepartmentId from MainGroups"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing this reader also close SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' The previous id is kept so OnIdChanged fires only when the loaded row is a
            ' different record.
            Dim oldId As Integer = mID
            mID = SqlReader(0)
            mName = IsNull(SqlReader(1), String.Empty)
            ' Null columns fall back to NoPrint and 0.
            mPickingListPrinterType = IsNull(SqlReader(2), MainGroupPickingListPrinterType.NoPrint)
            mMainGroupNo = IsNull(SqlReader(3), 0)
            mDepartmentId = IsNull(SqlReader(4), 0)

            If CloseReader Then SqlReader.Close()

            ' An already loaded department is pointed at the new id; if it is not loaded, the
            ' lazy getter picks up mDepartmentId later.
            If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentId

            If mAlternatives IsNot Nothing Then
                mAlternatives.Fill(Me)
            End If

            ' State is reset after all fields are set, so a freshly loaded record reads as
            ' unchanged, with its validity computed from the loaded values.
            SetObjectState(IObjectBase.ObjectStateEnum.Nothing)
            ValidateMe()
            SetIsChanged(False)
            If mID <> oldId Then
                OnIdChanged()
            End If
            OnPropertyChange(String.Empty)
            Return True
        End If
        ' With no row, the reader is closed and the fields keep their old values.
        SqlReader.Close()
        Return False
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' Saving uses its own connection from Database.CurrentDatabase, separate from the
            ' shared SqlCon.
            Using SqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Using SqlCmd As New SqlClient.SqlCommand("Update MainGroups set Name=@Name, PickingListPrinterType=@PickingListPrinterType, MainGroupNo=@MainGroupNo, DepartmentId=@DepartmentId where MainGroupID=@MainGroupID", SqlCon)
                    SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
                    SqlCmd.Parameters.AddWithValue("PickingListPrinterType", mPickingListPrinterType)
                    SqlCmd.Parameters.AddWithValue("MainGroupNo", mMainGroupNo)
                    SqlCmd.Parameters.AddWithValue("DepartmentId", IsNullIDDB(mDepartment, mDepartmentId))
                    SqlCon.Open()
                    If mID = 0 Then
                        ' The same command and parameters are reused with insert text, and
                        ' "output inserted.MainGroupId" returns the new identity, which
                        ' becomes mID.
                        SqlCmd.CommandText = "Insert into MainGroups (Name, PickingListPrinterType, MainGroupNo, DepartmentId) output inserted.MainGroupId Values (@Name, @PickingListPrinterType, @MainGroupNo, @DepartmentId)"
                        mID = SqlCmd.ExecuteScalar
                    Else
                        ' The id parameter is added only for the update branch, since the
                        ' insert text does not use it.
                        SqlCmd.Parameters.AddWithValue("MainGroupID", mID)
                        SqlCmd.ExecuteNonQuery()
                    End If
                End Using
            End Using

            If mAlternatives IsNot Nothing Then
                mAlternatives.AcceptChanges()
            End If

            If ObjectState = IObjectBase.ObjectStateEnum.Inserted Then
                OnPropertyChange("ID")
                OnIdChanged()
            End If
        Else
            ' An invalid record throws with the accumulated mError text, and SharedSaved is
            ' not raised.
            Throw New WarningException("Varegruppe er ikke gyldig" & vbNewLine & mError)
        End If

        ' An exception from any handler is swallowed so the save still counts as done, but
        ' handlers after the failing one are not called.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
            'Dette er pga events. Det kan være at noen har registrert seg for å få dette eventet før raisingen kommer
        End Try
    End Sub
#End Region

#Region " Error Handling "
    ''' <summary>
    ''' Holder styr på om objektet er gyldig. For å være ugyldig må det være noe alvorlig galt. ikke angivelse av en property verdi
    ''' er verdt dette. Gjør at man ikke kan lagre en invalid
    ''' </summary>
    ''' <remarks>Kan brukes i databinding for å vise at noe mangler</remarks>
    Protected Sub ValidateMe()
        ' mError is rebuilt from scratch each time. For example, an empty name plus an invalid
        ' alternative gives two lines of text and IsValid False.
        mError = String.Empty
        'legg inn kode som sjekker at de nødvendige erfelt er fyllt inn.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mAlternatives IsNot Nothing Then
            If Not mAlternatives.IsValid Then mError &= vbNewLine & "Et varealternativ har en feil. "
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Clear gjelder alle value objecter
    ''' </summary>
    Protected Overrides Sub InitMe()
        ' A new record starts invalid with the blank-name message already set, so it cannot be
        ' saved before a name is given, without running ValidateMe.
        mSqlId = "MainGroupID"
        mName = String.Empty
        mPickingListPrinterType = MainGroupPickingListPrinterType.NoPrint
        mIsValid = False
        mError = "Navn kan ikke være blankt"
    End Sub

    ''' <summary>
    ''' mID is left as it is; the loaded department and alternatives are cleared in place, and
    ''' the final ValidateMe leaves the record invalid because the name is now empty.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mMainGroupNo = 0
        mDepartmentId = 0

        If mAlternatives IsNot Nothing Then mAlternatives.Clear()
        If mDepartment IsNot Nothing Then mDepartment.Clear()

        mPickingListPrinterType = MainGroupPickingListPrinterType.NoPrint
        ValidateMe()
    End Sub

    'Defines the errors.
    Private mError As String
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    'Here we're supposed to validate the given property and
    'return the error description to display to the user.
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Every column returns an empty string, so all validation text is reported through
            ' Error.
            Return String.Empty
        End Get
    End Property
#End Region

#Region " Comparable "
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Compares by name with String.CompareTo, which is culture-sensitive; passing anything
        ' other than a MainGroup fails the cast, and passing Nothing fails on the name access.
        Return mName.CompareTo(DirectCast(obj, MainGroup).mName)
    End Function
#End Region

End Class
