' Holds one weekday row of the OpeningHours table and answers questions about the shop's weekly
' opening times. An instance is loaded by FetchMe, edited through its properties, checked by
' ValidateMe and CheckRules, and written back by SaveMe or removed by DeleteMe. These methods
' share the base connection SqlCon, and each opens it when it is closed. Validation messages are
' kept per property in mRules and joined into mError for IDataErrorInfo. The two shared functions
' open their own connection, read only each weekday's start time, and step day by day from a given
' moment to the nearest opening starts.
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("Weekday,StartTime,StopTime", "Weekday", "Åpningstid", "Åpningstider")>
Public Class OpeningHour
    Inherits PELLANOR.ObjectBase
    Implements ComponentModel.IDataErrorInfo
    Implements IComparable
    Private mWeekday As DayOfWeek
    Private mStartTime As TimeSpan
    Private mStopTime As TimeSpan
    Private mError As String
    ''' <summary>
    ''' Holds at most one message per property name, StartTime or StopTime; the Item indexer looks
    ''' up these keys, and the values joined together form mError.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' When ID is 0 or no row matches, the object gets the InitMe defaults instead of data.
        If ID = 0 OrElse Not FetchMe(Nothing, "OpeningHourId=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Ukedag")>
    Public Property Weekday As DayOfWeek
        Get
            Return mWeekday
        End Get
        Set(value As DayOfWeek)
            ' Weekday has no validation rule, so unlike the two times its setter does not call
            ' ValidateMe.
            If ChangeProperty(mWeekday, value) Then
                OnPropertyChange("Weekday")
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Åpningstid")>
    Public Property StartTime As TimeSpan
        Get
            Return mStartTime
        End Get
        Set(value As TimeSpan)
            If ChangeProperty(mStartTime, value) Then
                OnPropertyChange("StartTime")
                ' Revalidating on each change keeps mRules and IsValid in step with the field
                ' before Error is read or the object is saved.
                ValidateMe()
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Stengetid")>
    Public Property StopTime As TimeSpan
        Get
            Return mStopTime
        End Get
        Set(value As TimeSpan)
            If ChangeProperty(mStopTime, value) Then
                OnPropertyChange("StopTime")
                ValidateMe()
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand

        SqlComm.Parameters.AddWithValue("OpeningHourId", mID)
        SqlComm.CommandText = "Delete from OpeningHours where OpeningHourId=@OpeningHourId"

        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            SqlComm.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict; it becomes a WarningException built
            ' from the weekday and the referencing table name taken from the error text, so the
            ' bare rethrow below only runs for other errors.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mWeekday, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Reads one row into the fields. With no reader it runs its own query, with Filter appended as
    ''' the raw where clause, and hands the reader back through the ByRef argument; with a reader it
    ''' just takes the next row. CloseReader False leaves the reader open for further rows, and
    ''' because the reader is opened with CloseConnection, closing it also closes SqlCon.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim SqlComm As SqlClient.SqlCommand
        Dim IDChanged As Boolean

        If SqlReader Is Nothing Then
            SqlComm = SqlCon.CreateCommand
            SqlComm.CommandText = "Select OpeningHourId, Weekday, StartTime, StopTime from OpeningHours"
            If Filter <> "" Then
                SqlComm.CommandText += " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' OnIdChanged fires only when the loaded key differs from the current one, so
            ' refetching the same row does not signal a new identity.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            mWeekday = SqlReader.GetInt32(1)
            mStartTime = SqlReader.GetTimeSpan(2)
            mStopTime = SqlReader.GetTimeSpan(3)
            If CloseReader Then SqlReader.Close()
            ' The fields were set directly, bypassing ChangeProperty, so state and change flag are
            ' reset before the events fire; the empty name passed to OnPropertyChange marks every
            ' property as possibly changed.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.State_Original)
            SetIsChanged(False)
            ValidateMe()

            If IDChanged Then OnIdChanged()
            OnPropertyChange("")

            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function


    Protected Overrides Sub SaveMe()
        ' Only a valid object is written; an invalid one raises a WarningException carrying the
        ' joined rule messages.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlComm.Parameters.AddWithValue("Weekday", mWeekday)
            SqlComm.Parameters.AddWithValue("StartTime", mStartTime)
            SqlComm.Parameters.AddWithValue("StopTime", mStopTime)

            If mID = 0 Then ' Ny
                SqlComm.CommandText = "Insert into OpeningHours (Weekday, StartTime, StopTime) " & _
                  "output inserted.OpeningHourId Values (@Weekday, @StartTime, @StopTime)"
                ' The insert returns the new key through OUTPUT inserted.OpeningHourId, and once
                ' it is stored in mID later saves take the update branch.
                ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlComm.Parameters.AddWithValue("OpeningHourId", mID)
                SqlComm.CommandText = "Update OpeningHours set Weekday=@Weekday, StartTime=@StartTime, StopTime=@StopTime where OpeningHourId=@OpeningHourId"
                SqlComm.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            Throw New WarningException("Åpningstiden er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub
    ''' <summary>
    ''' Checks only the whole-day part of each time: 24:30 has Days 1 and gets a message, while
    ''' 23:59 has Days 0 and passes. StopTime is not compared with StartTime.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mStartTime.Days <> 0 Then
            mRules("StartTime") = "Åpningstiden må være mellom 00:00 og 23:59"
        Else
            mRules.Remove("StartTime")
        End If
        If mStopTime.Days <> 0 Then
            mRules("StopTime") = "Stengetiden må være mellom 00:00 og 23:59"
        Else
            mRules.Remove("StopTime")
        End If
        CheckRules()
    End Sub
    ''' <summary>
    ''' Joins the rule messages with line breaks into mError, raises a change of Error only when the
    ''' text differs, and marks the object invalid whenever any rule remains.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim Strings(mRules.Count - 1) As String
            mRules.Values.CopyTo(Strings, 0)
            Dim Err As String = Join(Strings, vbCrLf)
            If mError <> Err Then
                mError = Err
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub
    ''' <summary>
    ''' New objects default to Monday 10:00 to 18:00, and mSqlId is set to the key column name.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "OpeningHourId"
        mWeekday = DayOfWeek.Monday
        mStartTime = New TimeSpan(10, 0, 0)
        mStopTime = New TimeSpan(18, 0, 0)
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mWeekday = DayOfWeek.Monday
        mStartTime = New TimeSpan(10, 0, 0)
        mStopTime = New TimeSpan(18, 0, 0)
        ValidateMe()
    End Sub
    Public ReadOnly Property [Error] As String Implements ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Default Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then Return mRules(columnName)
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Orders by weekday alone, so two rows for the same day compare equal. DayOfWeek counts Sunday
    ''' as 0, so Sunday sorts before Monday. obj must be an OpeningHour or the cast fails.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return mWeekday.CompareTo(CType(obj, OpeningHour).mWeekday)
    End Function
    Public Overrides Function ToString() As String
        Return mWeekday.ToString & " " & mStartTime.ToString & " - " & mStopTime.ToString
    End Function

    ''' <summary>
    ''' Returns the start of the opening period that value falls in as Key and the next opening
    ''' start as Value; stop times play no part. With the Monday to Saturday 10:00 defaults,
    ''' Wednesday 11:00 gives Wednesday 10:00 to Thursday 10:00, Wednesday 09:00 gives Tuesday 10:00
    ''' to Wednesday 10:00, and Sunday 12:00 gives Saturday 10:00 to Monday 10:00.
    ''' </summary>
    Public Shared Function GetOpeningInterval(ByVal value As DateTime) As KeyValuePair(Of DateTime, DateTime)
        Dim dict As New Dictionary(Of DayOfWeek, TimeSpan)

        Using con As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim sql As SqlClient.SqlCommand = con.CreateCommand

            ' Any error while reading is caught and ignored, keeping whatever rows were read; when
            ' none were read, the defaults below apply.
            Try
                con.Open()
                sql.CommandText = "Select starttime, weekday from openinghours"
                Dim sqlRead As SqlClient.SqlDataReader = sql.ExecuteReader
                While sqlRead.Read()
                    ' If a weekday occurs in several rows, the last row read wins.
                    dict(CType(sqlRead.GetInt32(1), DayOfWeek)) = sqlRead.GetTimeSpan(0)
                End While
                sqlRead.Close()
                con.Close()
            Catch ex As Exception

            End Try
        End Using
        ' From here on the dictionary is never empty, and the day-stepping loops below rely on
        ' that to reach a listed day.
        If dict.Count = 0 Then
            dict.Add(DayOfWeek.Monday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Tuesday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Wednesday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Thursday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Friday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Saturday, New TimeSpan(10, 0, 0))
        End If
        Dim startTime As Date = value
        ' A moment at or after today's start belongs to today's period; otherwise the period began
        ' on the nearest earlier listed day.
        If dict.ContainsKey(startTime.DayOfWeek) AndAlso startTime.TimeOfDay >= dict(startTime.DayOfWeek) Then
            startTime = startTime.Date.Add(dict(startTime.DayOfWeek))
        Else
            startTime = startTime.AddDays(-1)
            While Not dict.ContainsKey(startTime.DayOfWeek)
                startTime = startTime.AddDays(-1)
            End While
            startTime = startTime.Date.Add(dict(startTime.DayOfWeek))
        End If

        Dim endTime As Date = value
        ' The period ends at today's start if that is still ahead, else at the next listed day's
        ' start, so exactly 10:00 on an open day runs to the following listed day.
        If dict.ContainsKey(endTime.DayOfWeek) AndAlso endTime.TimeOfDay < dict(endTime.DayOfWeek) Then
            endTime = endTime.Date.Add(dict(endTime.DayOfWeek))
        Else
            endTime = endTime.AddDays(1)
            While Not dict.ContainsKey(endTime.DayOfWeek)
                endTime = endTime.AddDays(1)
            End While
            endTime = endTime.Date.Add(dict(endTime.DayOfWeek))
        End If
        Return New KeyValuePair(Of Date, Date)(startTime, endTime)
    End Function

    ''' <summary>
    ''' Returns the latest opening start before value, with the rows read and defaulted as in
    ''' GetOpeningInterval. Here the test is strict: with the defaults, Wednesday at exactly 10:00
    ''' gives Tuesday 10:00, while Wednesday 10:01 gives Wednesday 10:00.
    ''' </summary>
    Public Shared Function GetLastOpeningHour(ByVal value As DateTime) As DateTime
        Dim dict As New Dictionary(Of DayOfWeek, TimeSpan)

        Using con As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim sql As SqlClient.SqlCommand = con.CreateCommand

            Try
                con.Open()
                sql.CommandText = "Select starttime, weekday from openinghours"
                Dim sqlRead As SqlClient.SqlDataReader = sql.ExecuteReader
                While sqlRead.Read()
                    dict(CType(sqlRead.GetInt32(1), DayOfWeek)) = sqlRead.GetTimeSpan(0)
                End While
                sqlRead.Close()
                con.Close()
            Catch ex As Exception

            End Try
        End Using
        If dict.Count = 0 Then
            dict.Add(DayOfWeek.Monday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Tuesday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Wednesday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Thursday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Friday, New TimeSpan(10, 0, 0))
            dict.Add(DayOfWeek.Saturday, New TimeSpan(10, 0, 0))
        End If
        If dict.ContainsKey(value.DayOfWeek) AndAlso value.TimeOfDay > dict(value.DayOfWeek) Then
            Return value.Date.Add(dict(value.DayOfWeek))
        Else
            value = value.AddDays(-1)
            While Not dict.ContainsKey(value.DayOfWeek)
                value = value.AddDays(-1)
            End While
            Return value.Date.Add(dict(value.DayOfWeek))
        End If
    End Function
End Class
