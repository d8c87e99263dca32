' Holds the single reminder-setup row from the SetupReminders table and builds shared lookup
' tables of name, text and day count keyed by reminder number. Refresh loads the row with the
' lowest SetupReminderId through the property setters, save inserts or updates that row, and both
' end by copying SkipCollectionNotice into a shared field. RefreshNames fills the shared
' dictionaries: keys -1 to -3 come from the setup row and fixed texts, positive keys from a list
' of Reminder objects. The shared getters build the dictionaries on first use and return fallback
' values for unknown numbers.
Imports PELLANOR

Public Class SetupReminders
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Each of the three setters raises PropertyChanged only when the value actually differs, so
    ''' Refresh assigning an unchanged value notifies no listener.
    ''' </summary>
    Public Property NoticeName As String
        Get
            Return mNoticeName
        End Get
        Set(value As String)
            If mNoticeName <> value Then
                mNoticeName = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NoticeName"))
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
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NoticeDays"))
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
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NoticeText"))
            End If
        End Set
    End Property

    Public Property ExternalCollection As Boolean = True
    Public Property SkipCollectionNotice As Boolean = True
    ''' <summary>
    ''' Shared copy of the last loaded or saved SkipCollectionNotice, readable without an instance
    ''' through GetSkipCollectionNotice; only UpdateSharedProperties writes it.
    ''' </summary>
    Private Shared mSkipCollectionNotice As Boolean

    Public Shared Function GetSkipCollectionNotice() As Boolean
        Return mSkipCollectionNotice
    End Function

    Private Sub UpdateSharedProperties()
        mSkipCollectionNotice = Me.SkipCollectionNotice
    End Sub

    ''' <summary>
    ''' Zero means no row has been read or inserted yet, and save uses this to choose between insert
    ''' and update.
    ''' </summary>
    Private mSetupReminderId As Integer = 0
    Private mNoticeText As String = String.Empty
    Private mNoticeName As String = String.Empty
    ''' <summary>
    ''' Same 14-day default that Refresh uses for a null NoticeDays and GetDays uses for an unknown
    ''' number.
    ''' </summary>
    Private mNoticeDays As Integer = 14

    ''' <summary>
    ''' All three are rebuilt together by RefreshNames, so the getters test mNames alone to decide
    ''' whether the tables exist.
    ''' </summary>
    Private Shared mNames As Dictionary(Of Integer, String)
    Private Shared mText As Dictionary(Of Integer, String)
    Private Shared mDays As Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Every new instance reads the database, including the temporary one built inside
    ''' RefreshNames.
    ''' </summary>
    Public Sub New()
        Refresh()
    End Sub

    Public Sub Refresh()
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim ReminderCommand As New SqlClient.SqlCommand("Select top 1 SetupReminderId, NoticeName, NoticeDays, NoticeText, ExternalCollection, SkipCollectionNotice from SetupReminders order by SetupReminderId", cn)
            cn.Open()
            Dim rd As SqlClient.SqlDataReader = ReminderCommand.ExecuteReader()
            ' With no row, all properties keep their current values and mSetupReminderId stays 0,
            ' so a later save inserts.
            If rd.Read() Then
                mSetupReminderId = rd.GetInt32(0)
                If (rd.IsDBNull(1)) Then
                    Me.NoticeName = String.Empty
                Else
                    Me.NoticeName = rd.GetString(1)
                End If
                If (rd.IsDBNull(2)) Then
                    Me.NoticeDays = 14
                Else
                    Me.NoticeDays = rd.GetInt32(2)
                End If
                If (rd.IsDBNull(3)) Then
                    Me.NoticeText = String.Empty
                Else
                    Me.NoticeText = rd.GetString(3)
                End If
                If (rd.IsDBNull(4)) Then
                    Me.ExternalCollection = True
                Else
                    Me.ExternalCollection = rd.GetBoolean(4)
                End If
                Me.SkipCollectionNotice = rd.GetBoolean(5)
            End If
            rd.Close()
            cn.Close()
        End Using
        ' Runs even when no row was read, so the shared flag follows this instance's
        ' SkipCollectionNotice in either case.
        UpdateSharedProperties()
    End Sub

    Public Sub save()
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim ReminderCommand As SqlClient.SqlCommand = cn.CreateCommand
            ReminderCommand.Parameters.AddWithValue("NoticeName", Me.NoticeName)
            ReminderCommand.Parameters.AddWithValue("NoticeDays", Me.NoticeDays)
            ReminderCommand.Parameters.AddWithValue("NoticeText", Me.NoticeText)
            ReminderCommand.Parameters.AddWithValue("ExternalCollection", Me.ExternalCollection)
            ReminderCommand.Parameters.AddWithValue("SkipCollectionNotice", Me.SkipCollectionNotice)
            cn.Open()
            ' The first save stores the id returned by the output clause, so later saves on the
            ' same instance update that row rather than inserting another.
            If mSetupReminderId = 0 Then
                ReminderCommand.CommandText = "Insert into SetupReminders (NoticeName, NoticeDays, NoticeText, ExternalCollection, SkipCollectionNotice) output inserted.SetupReminderId values (@NoticeName, @NoticeDays, @NoticeText, @ExternalCollection, @SkipCollectionNotice)"
                mSetupReminderId = CInt(ReminderCommand.ExecuteScalar())
            Else
                ' Added only here because the insert text has no @SetupReminderId.
                ReminderCommand.Parameters.AddWithValue("SetupReminderId", mSetupReminderId)
                ReminderCommand.CommandText = "Update SetupReminders set NoticeName=@NoticeName, NoticeDays=@NoticeDays, NoticeText=@NoticeText, ExternalCollection=@ExternalCollection, SkipCollectionNotice=@SkipCollectionNotice where SetupReminderId=@SetupReminderId"
                ReminderCommand.ExecuteNonQuery()
            End If
            cn.Close()
        End Using
        ' RefreshNames rereads the row just written through a fresh instance, so the lookup tables
        ' reflect the saved values before the shared flag is set from this one.
        RefreshNames()
        UpdateSharedProperties()
    End Sub

    ''' <summary>
    ''' Unknown negative numbers return one fixed placeholder, unknown zero or positive numbers a
    ''' second one.
    ''' </summary>
    Public Shared Function GetName(ReminderNo As Integer) As String
        If mNames Is Nothing Then
            RefreshNames()
        End If
        Dim MyTempVar As String = String.Empty
        If mNames.TryGetValue(ReminderNo, MyTempVar) Then
            GetName = MyTempVar
        ElseIf ReminderNo < 0 Then
            Return "* Følg opp inkasso *"
        Else
            Return "* Mangler oppsett *"
        End If
    End Function

    Public Shared Function GetText(ReminderNo As Integer) As String
        If mNames Is Nothing Then
            RefreshNames()
        End If
        Dim MyTempVar As String = String.Empty
        If mText.TryGetValue(ReminderNo, MyTempVar) Then
            GetText = MyTempVar
        ElseIf ReminderNo < 0 Then
            Return "* Følg opp inkasso *"
        Else
            Return "* Mangler oppsett *"
        End If
    End Function

    ''' <summary>
    ''' Unknown numbers fall back to 14 days.
    ''' </summary>
    Public Shared Function GetDays(ReminderNo As Integer) As Integer
        If mNames Is Nothing Then
            RefreshNames()
        End If
        Dim MyTempVar As Integer
        If mDays.TryGetValue(ReminderNo, MyTempVar) Then
            GetDays = MyTempVar
        Else
            Return 14
        End If
    End Function

    Public Shared Sub RefreshNames()
        mNames = New Dictionary(Of Integer, String)()
        mText = New Dictionary(Of Integer, String)()
        mDays = New Dictionary(Of Integer, Integer)()
        ' Constructing this instance reruns Refresh, which also resets the shared
        ' SkipCollectionNotice copy from the database.
        Dim SR = New SetupReminders()
        'Betalingsoppfordring
        mNames.Add(-1, SR.NoticeName)
        mText.Add(-1, SR.NoticeText)
        mDays.Add(-1, SR.NoticeDays)
        'Varsel: Utleggsbegjæring
        mNames.Add(-2, "Betalingsoppfordring")
        ' Step -2 shows a short fixed marker when collection is external, otherwise the full
        ' notice text.
        If SR.ExternalCollection Then
            mText.Add(-2, "-= SENDES TIL INKASSO =-")
        Else
            mText.Add(-2, "VARSEL FØR UTLEGGSBEGJÆRING ihht tvangsfullbyrdelsesloven §§ 4-18 og 4-19" & vbCrLf & vbCrLf &
                      "De varsles med dette om at skyldig beløp må være betalt innen to uker fra avsendelse av dette varsel. Dersom kravet ikke betales i sin helhet innen fristen vil kravet bli begjært inndrevet ved hjelp av namsmyndighetene. Dette vil medføre ytterligere omkostninger.")
        End If
        ' Example: with NoticeDays 10 and SkipCollectionNotice true, step -2 waits 10 days; with
        ' it false, 14 regardless of NoticeDays.
        If SR.SkipCollectionNotice Then
            mDays.Add(-2, SR.NoticeDays)
        Else
            mDays.Add(-2, 14)
        End If
        'Brev til namsmannen
        mNames.Add(-3, "Brev til namsmannen")
        If SR.ExternalCollection Then
            mText.Add(-3, "-= FØLG OPP INKASSOSAKEN =-")
        Else
            mText.Add(-3, "-= SEND KRAVET TIL NAMSMANNEN =-" & vbCrLf & vbCrLf &
                          "Gå til www.politiet.no og velg tjenesten 'Namsmann og forliksråd', velg så 'Begjære utleggsforretning' og deretter 'Tvangsinndrive faktura'. Her finner du skjema for begjæring om utlegg og forliksklage.")
        End If
        mDays.Add(-3, 14)
        SR = Nothing
        ' Positive keys start at 1: with two reminders, index 0 becomes key 1 and index 1 key 2,
        ' so they never meet the negative keys; indexer assignment is used instead of Add.
        Dim reminders As New SmartList(Of Reminder)(True)
        For i As Integer = 0 To reminders.Count - 1
            mNames(i + 1) = reminders(i).Name
            mText(i + 1) = reminders(i).Text
            mDays(i + 1) = reminders(i).Days
        Next
    End Sub
    ''' <summary>
    ''' Raised only by the NoticeName, NoticeDays and NoticeText setters; ExternalCollection and
    ''' SkipCollectionNotice change silently.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
