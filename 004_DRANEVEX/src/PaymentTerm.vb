' Represents one invoice payment term, turns it into a due date, and stores it in the PaymentTerms
' table. Property setters go through ChangeProperty and raise change notifications only when the
' value differs. Changing Name also re-runs ValidateMe, which keeps mError and the valid flag in
' step. FetchMe loads one row and resets the object to unchanged, and SaveMe inserts when mID is 0
' or updates otherwise, but only while the object is valid. CompareTo orders terms by Months and
' then Days.
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("ID,Name,FreeMonth,Months,Days", "Name", "Betalingsbetingelse", "Betalingsbetingelser")> _
Public Class PaymentTerm
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo, IComparable


#Region "Declarations"
    Private mName As String
    Private mFreeMonth As Boolean
    Private mMonths As Integer
    Private mDays As Integer
    Private mError As String
#End Region

#Region "Constructors, destructor and basic setup functions"
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or a row that FetchMe cannot find, leaves the object in its initial blank
        ' state. FetchMe is called with no reader, so it builds its own reader and closes it after
        ' reading.
        If ID = 0 OrElse Not FetchMe(Nothing, String.Concat("PaymentTermID=", CStr(ID)), True) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies the backing fields directly, bypassing the setters, so no change notifications or
    ''' validation run during the copy.
    ''' </summary>
    Public Sub New(ByVal original As PaymentTerm)
        mSqlId = "PaymentTermID"
        mError = String.Empty
        mIsValid = True
        '--  Auto generated code. Insert new property initializations here --
        mID = original.mID

        mName = original.mName
        mFreeMonth = original.mFreeMonth
        mMonths = original.mMonths
        mDays = original.mDays
        '--  Auto generated code. Insert new property initializations here --
    End Sub
#End Region

#Region "Properties"
    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Normal, "", 150, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Name is the only field validation looks at, so only this setter re-validates.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Normal, "", 60, "Fri mnd")> _
    Public Property FreeMonth() As Boolean
        Get
            Return mFreeMonth
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mFreeMonth, Value) Then
                OnPropertyChange("FreeMonth")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Normal, "", 70, "Måneder")> _
    Public Property Months() As Integer
        Get
            Return mMonths
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mMonths, Value) Then
                OnPropertyChange("Months")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIO(PELLANOR.PropertyType.Normal, "", 70, "Dager")> _
    Public Property Days() As Integer
        Get
            Return mDays
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mDays, Value) Then
                OnPropertyChange("Days")
            End If
        End Set
    End Property

#End Region

    Public Function GetDueDate(ByVal InvoiceDate As Date) As Date
        Dim RetDate As Date

        RetDate = InvoiceDate
        ' With the free month, the date first moves to the last day of the invoice month. For
        ' example, 15 March + 1 month = 15 April, and minus 15 days gives 31 March. Likewise, 31
        ' January + 1 month = 28 February, and minus 28 days gives 31 January.
        If mFreeMonth Then
            ' Add 1 month 
            RetDate = RetDate.AddMonths(1)
            ' Set to last day of the invoice month
            RetDate = RetDate.AddDays(-RetDate.Day)
        End If
        ' Months are added before days. For example, 31 March + 1 month clamps to 30 April, and +
        ' 10 days gives 10 May. Without a free month, 15 March with 0 months and 30 days gives 14
        ' April.
        RetDate = RetDate.AddMonths(mMonths)
        RetDate = RetDate.AddDays(mDays)
        Return RetDate
    End Function

    Public Function IsCOD() As Boolean
        ' True only when GetDueDate would return the invoice date unchanged.
        Return mDays = 0 AndAlso mMonths = 0 AndAlso FreeMonth = False
    End Function

#Region "Save and Delete functions"
    ' Delete self from the SQL database
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("PaymentTermID", mID)
        Cmd.CommandText = "delete from PaymentTerms where PaymentTermID=@PaymentTermID"
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, here a row elsewhere still
            ' referencing this term. It becomes a WarningException naming the term and the table
            ' parsed from the message.
            If Ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(Ex.Message)))
            End If
            ' Any other SQL error propagates unchanged, and the Finally block still closes the
            ' connection.
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ' Fetch self from the SQL database. If called with a reader only read data
    ' from this one. Otherwise use the Filter to create a reader.
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd = SqlCon.CreateCommand
            Cmd.CommandText = "Select PaymentTermID, Name, FreeMonth, Months, Days from PaymentTerms"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Reads a single row. A caller passing its own reader with CloseReader False can call
        ' again to load the following rows into other objects.
        If SqlReader.Read() Then
            mID = CInt(SqlReader(0))
            ' IsNull substitutes defaults for database nulls before the casts, so a null column
            ' yields an empty name, False or 0.
            mName = CStr(IsNull(SqlReader(1), String.Empty))
            mFreeMonth = CBool(IsNull(SqlReader(2), False))
            mMonths = CInt(IsNull(SqlReader(3), 0))
            mDays = CInt(IsNull(SqlReader(4), 0))
            If CloseReader Then
                SqlReader.Close()
            End If
            ' State is reset only after all fields are loaded, so listeners notified below see a
            ' complete, unchanged object.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed even if the caller supplied it.
            SqlReader.Close()
            Return False
        End If
    End Function

    ' Set me to my initial state.
    Protected Overrides Sub InitMe()
        mSqlId = "PaymentTermID"
        ' Only Name is reset here, so a new object starts invalid until a name is set.
        mName = String.Empty

        ValidateMe()
    End Sub

    ' Clear me of data
    Protected Overrides Sub ClearMe()
        mSqlId = "PaymentTermID"
        mName = String.Empty
        mFreeMonth = False
        mMonths = 0
        mDays = 0

        ValidateMe()
    End Sub

    ' Save my properties to the SQL database
    Protected Overrides Sub SaveMe()
        ' Invalid objects never reach the database; the warning below carries the current mError
        ' text.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim Cmd = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.AddWithValue("FreeMonth", mFreeMonth)
            Cmd.Parameters.AddWithValue("Months", mMonths)
            Cmd.Parameters.AddWithValue("Days", mDays)
            ' An mID of 0 marks an unsaved term. The OUTPUT clause returns the new identity, which
            ' becomes mID, so later saves update that row.
            If mID = 0 Then
                Cmd.CommandText = "Insert into PaymentTerms " _
                & "(Name, FreeMonth, Months, Days) output inserted.PaymentTermID " _
                & "Values " _
                & "(@Name, @FreeMonth, @Months, @Days)"
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The ID parameter is needed only by the update statement.
                Cmd.Parameters.AddWithValue("PaymentTermID", mID)
                Cmd.CommandText = "Update PaymentTerms set " _
                & "Name=@Name, " _
                & "FreeMonth=@FreeMonth, " _
                & "Months=@Months, " _
                & "Days=@Days " _
                & "where PaymentTermID=@PaymentTermID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Betalingsbetingelse er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

#End Region

#Region "Validate"
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Name is the only rule checked, so any Months or Days value is accepted.
        If Name = String.Empty Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

#Region "Errorhandling"
    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Every column reports no error, so the single validation message is available only
            ' through Error.
            Return String.Empty
        End Get
    End Property
#End Region

    Public Overrides Function ToString() As String
        ' Lets lists and combo boxes display the term by its name.
        Return mName
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim CompareValue As Integer

        ' FreeMonth and Name are ignored, so two terms with equal Months and Days compare as 0.
        ' DirectCast throws if obj is not a PaymentTerm.
        CompareValue = mMonths.CompareTo(DirectCast(obj, PaymentTerm).mMonths)
        If CompareValue = 0 Then
            CompareValue = mDays.CompareTo(DirectCast(obj, PaymentTerm).mDays)
        End If
        Return CompareValue
    End Function
End Class
