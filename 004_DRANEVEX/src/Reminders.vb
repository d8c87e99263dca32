' Keeps payment reminder levels for unpaid invoices as Reminder rows in the Reminders table, and
' keeps the single settings row for the final notice and collection steps in SetupReminders.
' Reminder loads, validates, inserts, updates and deletes one level through the ObjectBase hooks,
' using the SqlCon connection and closing it after each call. SetupReminders reads and writes the
' settings row. Its shared RefreshNames builds three lookup tables keyed by reminder number: -1
' for the final notice, -2 for the payment demand, -3 for the enforcement-officer letter, and 1
' upward for the Reminder levels. GetName, GetText and GetDays read those tables, building them on
' first use, and save rebuilds them.
Imports PELLANOR
Imports System.ComponentModel
Imports DRANEVEX.My.Resources

''' <summary>
''' Maps Days, Name and Text to columns, with ID as the key property and Purring/Purringer as the
''' singular and plural display names.
''' </summary>
<ALTALIOClass("Days,Name,Text", "ID", "Purring", "Purringer")>
Public Class Reminder
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable



    ' Variables
    Private mName As String
    Private mText As String
    Private mDays As Integer
    ''' <summary>
    ''' Holds the message from the last ValidateMe run; it is empty when the reminder is valid, and
    ''' it is returned through IDataErrorInfo.Error.
    ''' </summary>
    Private mError As String

#Region " Constructor "
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, falls back to Init, so the caller gets a fresh
    ''' unsaved reminder instead of an exception.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "ReminderId=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Init runs first so that the defaults are in place before the name is assigned; the Name
    ''' setter then revalidates.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub
#End Region

#Region " Properties "
    ' Navn
    <ALTALIO(PropertyType.Varchar, Caption:="Navn", Index:=100)>
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            ' Revalidates only on Name, because the name is the only field that ValidateMe checks.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    ' Text
    <ALTALIO(PropertyType.Varchar, Caption:="Tekst", Index:=200)>
    Public Property Text() As String
        Get
            Text = mText
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mText, Value) Then
                OnPropertyChange("Text")
            End If
        End Set
    End Property

    ' Dager
    <ALTALIO(PropertyType.Varchar, Caption:="Dager", Index:=70)>
    Public Property Days() As Integer
        Get
            Days = mDays
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mDays, Value) Then
                OnPropertyChange("Days")
            End If
        End Set
    End Property
#End Region

#Region " Protected Methods "
    ''' <summary>
    ''' Deletes by the stored ID. The Finally block closes the shared connection whether the delete
    ''' succeeds or fails.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("ReminderId", mID)
        cmd.CommandText = "Delete from Reminders where ReminderId=@ReminderId"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, here a reminder still referenced by
            ' another table. It becomes a WarningException that names this reminder and the
            ' referencing table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Works in two modes. If SqlReader is Nothing, the method builds its own query from Filter,
    ''' and CloseConnection ties the connection's lifetime to the reader. If a caller passes an open
    ''' reader, the method reads its next row, and CloseReader=False leaves that reader open for
    ''' further rows. The column order must match the ordinal reads below.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, Optional ByVal CloseReader As Boolean = True) As Boolean
        Dim cmd As SqlClient.SqlCommand
        Dim IdChange As Boolean

        If SqlReader Is Nothing Then
            cmd = SqlCon.CreateCommand
            cmd.CommandText = "Select ReminderId, Name, text, days from Reminders"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' IdChange records whether the row belongs to a different object than before, so that
            ' OnIdChanged fires only on a real identity change and not on a reload of the same ID.
            If Not (mID = SqlReader.GetInt32(0)) Then
                mID = SqlReader.GetInt32(0)
                IdChange = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            mText = IsNull(SqlReader(2), String.Empty)
            ' A NULL days column falls back to 14, the same default that InitMe and ClearMe use.
            mDays = IsNull(SqlReader(3), 14)
            If CloseReader Then
                SqlReader.Close()
            End If
            ' The state is set to Loaded and the changed flag is cleared only after all fields are
            ' assigned. Listeners notified afterwards see a clean, validated object, and the empty
            ' property name signals that every property changed.
            SetObjectState(IObjectBase.ObjectStateEnum.Loaded)
            SetIsChanged(False)
            ValidateMe()
            If IdChange Then
                OnIdChanged()
            End If
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed even when the caller supplied it, so a caller's
            ' loop over a shared reader ends here.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        Dim cmd As SqlClient.SqlCommand

        ' An invalid reminder never reaches the database. The warning carries mError, which at
        ' present can only be the blank-name message.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            cmd = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Text", mText)
            cmd.Parameters.AddWithValue("Days", mDays)
            If mID = 0 Then
                ' The OUTPUT clause returns the new identity in the same round trip. ExecuteScalar
                ' hands it back, and it is stored as mID, so the next SaveMe updates that row
                ' instead of inserting another.
                cmd.CommandText = "Insert into Reminders (Name, text, days) output inserted.ReminderId " & _
                    "Values (@Name, @text, @days)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ReminderId", mID)
                cmd.CommandText = "Update Reminders set Name=@Name, text=@text, days=@days " & _
                    "where ReminderId=@ReminderId"
                cmd.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            Throw New WarningException("Purringen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub


    ''' <summary>
    ''' The only rule is a non-empty name. Days and Text are accepted as they are, including zero or
    ''' negative days.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Sets the key column name used by the base class, plus the same defaults as ClearMe. mText is
    ''' not set here.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "ReminderId"
        mName = String.Empty
        mDays = 14
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mText = String.Empty
        mDays = 14
        ValidateMe()
    End Sub
#End Region


#Region " IDataErrorInfo Members "

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for every column, so bound controls show no per-field errors; only
    ''' Error reports a problem.
    ''' </summary>
    ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Sorts reminders by name with the default culture-sensitive string comparison.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return mName.CompareTo(CType(obj, Reminder).mName)
    End Function

    Public Overrides Function ToString() As String
        ToString = mName
    End Function

    ''' <summary>
    ''' Marks this reminder as changed when a linked object's ID changes, so that a later save
    ''' writes it.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.HasChanged)
    End Sub

End Class

''' <summary>
''' Wraps the single settings row in SetupReminders and owns the shared lookup tables that translate
''' a reminder number into a name, a letter text and a number of days.
''' </summary>
Public Class SetupReminders
    Implements INotifyPropertyChanged
    Public Property ExternalCollection As Boolean = True
    ''' <summary>
    ''' A shared copy of the last loaded or saved SkipCollectionNotice value. It lets
    ''' GetSkipCollectionNotice answer without an instance; it is updated by UpdateSharedProperties
    ''' after Refresh and save.
    ''' </summary>
    Private Shared mSkipCollectionNotice As Boolean
    Public Property SkipCollectionNotice As Boolean = True
    Public Shared Function GetSkipCollectionNotice() As Boolean
        Return mSkipCollectionNotice
    End Function

    ''' <summary>
    ''' Zero means no settings row has been read or written yet, and save then inserts instead of
    ''' updating.
    ''' </summary>
    Private mSetupReminderId As Integer = 0
    Private mNoticeText As String = String.Empty
    Private mNoticeName As String = String.Empty
    Private mNoticeDays As Integer = 14

    Public Property NoticeName As String
        Get
            Return mNoticeName
        End Get
        Set(value As String)
            ' Each setter raises PropertyChanged only when the value actually differs, so a
            ' Refresh that reloads identical values raises no events.
            If mNoticeName <> value Then
                mNoticeName = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("NoticeName"))
            End If
        End Set
    End Property

    Public Property NoticeDays As Integer
        Get
            Return mNoticeDays
        End Get
        Set(value As Integer)
            If mNoticeDays <> value Then
                mNoticeDays = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("NoticeDays"))
            End If
        End Set
    End Property


    Public Property NoticeText As String
        Get
            Return mNoticeText
        End Get
        Set(value As String)
            If mNoticeText <> value Then
                mNoticeText = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("NoticeText"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lookup tables keyed by reminder number. They are always created together in RefreshNames, so
    ''' a null mNames means that none of the three is built yet.
    ''' </summary>
    Private Shared mNames As Dictionary(Of Integer, String)
    Private Shared mText As Dictionary(Of Integer, String)
    Private Shared mDays As Dictionary(Of Integer, Integer)

    Private Sub UpdateSharedProperties()
        mSkipCollectionNotice = SkipCollectionNotice
    End Sub

    Public Sub New()
        Refresh()
    End Sub

    ''' <summary>
    ''' Reads only the lowest SetupReminderId row. If the table is empty, every property keeps its
    ''' current value and mSetupReminderId stays 0. For NULL columns, text falls back to empty, days
    ''' to 14 and ExternalCollection to True.
    ''' </summary>
    Public Sub Refresh()
        Using sqlcon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim cmd As New SqlClient.SqlCommand("Select top 1 SetupReminderId, NoticeName, NoticeDays, NoticeText, ExternalCollection, SkipCollectionNotice from SetupReminders order by SetupReminderId", sqlcon)
            Dim reader As SqlClient.SqlDataReader

            sqlcon.Open()

            reader = cmd.ExecuteReader()
            If reader.Read Then
                mSetupReminderId = reader.GetInt32(0)
                If reader.IsDBNull(1) Then
                    NoticeName = String.Empty
                Else
                    NoticeName = reader.GetString(1)
                End If
                If reader.IsDBNull(2) Then
                    NoticeDays = 14
                Else
                    NoticeDays = reader.GetInt32(2)
                End If
                If reader.IsDBNull(3) Then
                    NoticeText = String.Empty
                Else
                    NoticeText = reader.GetString(3)
                End If

                If reader.IsDBNull(4) Then
                    ExternalCollection = True
                Else
                    ExternalCollection = reader.GetBoolean(4)
                End If

                SkipCollectionNotice = reader.GetBoolean(5)
            End If
            reader.Close()
            sqlcon.Close()
        End Using
        UpdateSharedProperties()
    End Sub

    ''' <summary>
    ''' Inserts the first row or updates the known one. It then calls RefreshNames, which builds a
    ''' new SetupReminders from the database, so the lookup tables reflect what was just written.
    ''' </summary>
    Public Sub save()
        Using sqlcon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand
            cmd = sqlcon.CreateCommand
            cmd.Parameters.AddWithValue("NoticeName", Me.NoticeName)
            cmd.Parameters.AddWithValue("NoticeDays", Me.NoticeDays)
            cmd.Parameters.AddWithValue("NoticeText", Me.NoticeText)
            cmd.Parameters.AddWithValue("ExternalCollection", Me.ExternalCollection)
            cmd.Parameters.AddWithValue("SkipCollectionNotice", SkipCollectionNotice)

            sqlcon.Open()
            If mSetupReminderId = 0 Then
                cmd.CommandText = "Insert into SetupReminders (NoticeName, NoticeDays, NoticeText, ExternalCollection, SkipCollectionNotice) output inserted.SetupReminderId " &
                    "values (@NoticeName, @NoticeDays, @NoticeText, @ExternalCollection, @SkipCollectionNotice)"
                mSetupReminderId = cmd.ExecuteScalar
            Else
                cmd.Parameters.AddWithValue("SetupReminderId", mSetupReminderId)
                cmd.CommandText = "Update SetupReminders set NoticeName=@NoticeName, NoticeDays=@NoticeDays, NoticeText=@NoticeText, ExternalCollection=@ExternalCollection, SkipCollectionNotice=@SkipCollectionNotice where SetupReminderId=@SetupReminderId"
                cmd.ExecuteNonQuery()
            End If
            sqlcon.Close()
        End Using
        RefreshNames()
        UpdateSharedProperties()
    End Sub

    ''' <summary>
    ''' The reminder number is a key into mNames, not a list index. An unknown negative number, such
    ''' as -4, gets a follow-up-collection placeholder; zero or a number past the last level gets a
    ''' missing-setup placeholder.
    ''' </summary>
    Public Shared Function GetName(ByVal ReminderNo As Integer) As String
        Dim retval As String = String.Empty

        If mNames Is Nothing Then
            RefreshNames()
        End If
        If mNames.TryGetValue(ReminderNo, retval) Then
            Return retval
        ElseIf ReminderNo < 0 Then
            Return "* Følg opp inkasso *"
        Else
            Return "* Mangler oppsett *"
        End If

    End Function

    ''' <summary>
    ''' Same lookup and placeholder rules as GetName, applied to the letter texts.
    ''' </summary>
    Public Shared Function GetText(ByVal ReminderNo As Integer) As String
        Dim retval As String = String.Empty

        If mNames Is Nothing Then
            RefreshNames()
        End If
        If mText.TryGetValue(ReminderNo, retval) Then
            Return retval
        ElseIf ReminderNo < 0 Then
            Return "* Følg opp inkasso *"
        Else
            Return "* Mangler oppsett *"
        End If

    End Function

    ''' <summary>
    ''' Any unknown number, negative or not, yields 14 days. Example: with three Reminder levels,
    ''' GetDays(4) returns 14.
    ''' </summary>
    Public Shared Function GetDays(ByVal ReminderNo As Integer) As Integer
        Dim retval As Integer

        If mNames Is Nothing Then
            RefreshNames()
        End If
        If mDays.TryGetValue(ReminderNo, retval) Then
            Return retval
        Else
            Return 14
        End If

    End Function


    ''' <summary>
    ''' Rebuilds all three tables from scratch. Each call constructs a SetupReminders, whose
    ''' constructor rereads the settings row from the database.
    ''' </summary>
    Public Shared Sub RefreshNames()
        Dim [Rem] As SetupReminders
        Dim index As Integer
        mNames = New Dictionary(Of Integer, String)
        mText = New Dictionary(Of Integer, String)
        mDays = New Dictionary(Of Integer, Integer)

        [Rem] = New SetupReminders
        mNames.Add(-1, [Rem].NoticeName)
        mText.Add(-1, [Rem].NoticeText)
        mDays.Add(-1, [Rem].NoticeDays)
        mNames.Add(-2, "Betalingsoppfordring")
        ' With ExternalCollection on, the payment-demand and enforcement-officer texts become
        ' short internal instructions instead of the letter wording.
        If [Rem].ExternalCollection Then
            mText.Add(-2, "-= SENDES TIL INKASSO =-")
        Else
            mText.Add(-2, "VARSEL FØR UTLEGGSBEGJÆRING ihht tvangsfullbyrdelsesloven §§ 4-18 og 4-19" & vbCrLf & vbCrLf &
                      "De varsles med dette om at skyldig beløp må være betalt innen to uker fra avsendelse av dette varsel. Dersom kravet ikke betales i sin helhet innen fristen vil kravet bli begjært inndrevet ved hjelp av namsmyndighetene. Dette vil medføre ytterligere omkostninger.")
        End If
        ' The payment demand uses the notice's days only when SkipCollectionNotice is on. Example:
        ' with NoticeDays 10, GetDays(-2) is 10 when the flag is set and 14 when it is not.
        If [Rem].SkipCollectionNotice Then
            mDays.Add(-2, [Rem].NoticeDays)
        Else
            mDays.Add(-2, 14)
        End If
        mNames.Add(-3, "Brev til namsmannen")
        If [Rem].ExternalCollection Then
            mText.Add(-3, "-= FØLG OPP INKASSOSAKEN =-")
        Else
            mText.Add(-3, "-= SEND KRAVET TIL NAMSMANNEN =-" & vbCrLf & vbCrLf &
                      "Gå til www.politiet.no og velg tjenesten 'Namsmann og forliksråd', velg så 'Begjære utleggsforretning' og deretter 'Tvangsinndrive faktura'. Her finner du skjema for begjæring om utlegg og forliksklage.")
        End If
        mDays.Add(-3, 14)
        [Rem] = Nothing
        ' Numbers the Reminder levels 1 upward in the order the list returns them: the first item
        ' becomes reminder 1, the second reminder 2, and so on. Indexer assignment is used, so
        ' these keys never clash with the negative entries already added.
        With New SmartList(Of Reminder)(True)
            For index = 0 To .Count - 1
                mNames.Item(index + 1) = .Item(index).Name
                mText.Item(index + 1) = .Item(index).Text
                mDays.Item(index + 1) = .Item(index).Days
            Next
        End With
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
