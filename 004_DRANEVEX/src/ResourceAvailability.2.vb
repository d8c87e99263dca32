' Answers scheduling questions about resources by querying the resources, resourceavailability,
' resourceunavailability and resourceallocations tables through SqlClient. CheckAvailability
' counts the allocations that overlap one requested interval. FindNextAvailability builds one
' large query that pairs each free candidate start with the nearest free candidate stop and
' returns the earliest gaps long enough for a duration. FindNextAvailableResourceID picks a
' resource with no allocation overlapping a window. Each shared method opens its own connection
' from Database.CurrentDatabase, runs one command and closes it, so calls share no state.
Imports System.Data.SqlClient
Imports PELLANOR

''' <summary>
''' Read-only result of a search: a resource, when a free gap starts, and how long it lasts until
''' the next blocking point.
''' </summary>
Public Class ResourceAvailability

#Region "Member variables"
	''' <summary>
	''' Set only by the constructor; the class has no setters.
	''' </summary>
	Private mResource As Resource
	Private mStartDateTime As DateTime
	''' <summary>
	''' Length of the free gap; FindNextAvailability fills it from a minute count and leaves it zero
	''' when the database returns none.
	''' </summary>
	Private mDuration As TimeSpan
#End Region

#Region "Constructors"
	''' <summary>
	''' Stores the values as given, with no checks; FindNextAvailability passes Nothing for missing
	''' columns, which becomes DateTime.MinValue and a zero TimeSpan.
	''' </summary>
	Public Sub New(ByVal Resource As Resource, ByVal StartDateTime As DateTime, ByVal Duration As TimeSpan)
		mResource = Resource
		mStartDateTime = StartDateTime
		mDuration = Duration
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property Resource As Resource
		Get
			Return mResource
		End Get
	End Property

	Public ReadOnly Property StartDateTime As DateTime
		Get
			Return mStartDateTime
		End Get
	End Property

	Public ReadOnly Property Duration As TimeSpan
		Get
			Return mDuration
		End Get
	End Property
#End Region

#Region "Shared methods"
	''' <summary>
	''' Returns True only when no allocation row for the resource overlaps the span from StartDate
	''' to Stopdate; when Stopdate is given, Duration is ignored.
	''' </summary>
	Public Shared Function CheckAvailability(ByVal Resource As Resource, ByVal StartDate As DateTime, ByVal Stopdate As DateTime?, ByVal Duration As TimeSpan) As Boolean
		' Example: a start of 10:00 with a 90-minute duration and no stop gives a stop of 11:30.
		If Not Stopdate.HasValue Then Stopdate = StartDate.Add(Duration)
		Dim connection As New SqlClient.SqlConnection(Database.CurrentDatabase)
		Dim command As SqlClient.SqlCommand = connection.CreateCommand
		Dim result As Boolean

		'check if any allocations overlap requested timespan
		command.Parameters.AddWithValue("ResourceID", Resource.ID)
		command.Parameters.AddWithValue("StartDateTime", StartDate)
		command.Parameters.AddWithValue("StopDateTime", Stopdate)
		' Two intervals overlap when each starts before the other ends; an allocation with a null
		' StopDateTime is open-ended and overlaps everything after its start. Both comparisons are
		' strict, so an allocation ending exactly at 10:00 does not block a request starting at
		' 10:00.
		command.CommandText = "select count(ResourceAllocationID) from resourceallocations where ResourceID=@ResourceID and StartDateTime<@StopDateTime and (StopDateTime>@StartDateTime or StopDateTime is null)"

		connection.Open()
		' count() always yields one row, so the scalar is present; its Object value is converted
		' implicitly to Integer.
		Dim numOfAllocations As Integer = command.ExecuteScalar
		connection.Close()

		If numOfAllocations = 0 Then
			result = True
		Else
			result = False
		End If
		Return result
	End Function

	''' <summary>
	''' Returns up to NumOfResults gaps ordered by start time. An empty resource list means all
	''' resources, and an empty weekday list means any weekday. A gap starts at a free moment and
	''' runs to the nearest free stop moment for the same resource; only gaps of at least Duration
	''' are kept.
	''' </summary>
	Public Shared Function FindNextAvailability(ByVal Resources As List(Of Resource), ByVal StartDateTime As DateTime?, ByVal Duration As TimeSpan, ByVal WeekDays As List(Of DayOfWeek), ByVal NumOfResults As Integer) As List(Of ResourceAvailability)
		Dim connection As New SqlClient.SqlConnection(Database.CurrentDatabase)
		Dim command As SqlClient.SqlCommand = connection.CreateCommand
		Dim result As List(Of ResourceAvailability)
		Dim sqlreader As SqlDataReader

		Dim resourceString As String = String.Empty
		Dim allocationResourceString As String = String.Empty
		Dim weekdayString As String = String.Empty

		' The search starts now when no start is given; a count below 1 still asks for one row,
		' since the count is inlined into "select top".
		If Not StartDateTime.HasValue Then StartDateTime = Now
		If NumOfResults < 1 Then NumOfResults = 1

		'add resource restrictions
		If Resources.Count > 1 Then
			' IDs are inlined as numbers, so IDs 3 and 7 yield " and Resources.ResourceID in
			' (3,7)". Two strings are needed because the union branches select from different
			' tables: the Resources-based branches take resourceString, and the
			' ResourceAllocations-based branches take allocationResourceString.
			resourceString = " and Resources.ResourceID in (" & Resources(0).ID
			allocationResourceString = " and ResourceAllocations.ResourceID in (" & Resources(0).ID
			For count As Integer = 1 To Resources.Count - 1
				resourceString &= "," & Resources(count).ID
				allocationResourceString &= "," & Resources(count).ID
			Next
			resourceString &= ")"
			allocationResourceString &= ")"
		ElseIf Resources.Count = 1 Then
			resourceString = " and Resources.ResourceID=" & Resources(0).ID
			allocationResourceString = " and ResourceAllocations.ResourceID=" & Resources(0).ID
		End If

		'add weekday restrictions
		If WeekDays.Count > 1 Then
			' DayOfWeek counts Sunday as 0, so adding 1 gives 1 to 7, matching datepart(dw) when
			' Sunday is day 1; Monday becomes 2. The filter goes into the HAVING clause and tests
			' the gap start.
			weekdayString = " and datepart(dw,AvailableStart.StartDateTime) in (" & WeekDays(0) + 1
			For count As Integer = 1 To WeekDays.Count - 1
				weekdayString &= "," & WeekDays(count) + 1
			Next
			weekdayString &= ")"
		ElseIf WeekDays.Count = 1 Then
			weekdayString = " and datepart(dw,AvailableStart.StartDateTime) = " & WeekDays(0) + 1
		End If

		'compose command
		command.Parameters.AddWithValue("Duration", Duration.TotalMinutes)
		command.Parameters.AddWithValue("StartDateTime", StartDateTime)
		command.Parameters.AddWithValue("NumOfResults", NumOfResults)
		' Output columns are the resource, the gap start and the gap length in minutes. The
		' AvailableStart derived table that follows unions three kinds of candidate start. The
		' first is each day from @StartDateTime onward (offsets 0 to 999 days built from three
		' digit tables as n1 + n3*10 + n2*100) plus a weekly availability start time, kept only
		' where no unavailability or allocation covers it. The other two are the end of each
		' unavailability and the end of each allocation, kept only when their time of day lies
		' inside an availability rule and nothing else covers them.
		command.CommandText = "select top " & NumOfResults & " AvailableStart.ResourceID, AvailableStart.StartDateTime, datediff(mi,AvailableStart.StartDateTime,min(AvailableStop.StopDateTime)) from"

		'select possible startdatetimes
		command.CommandText &= " (select resources.resourceid, date + starttime as StartDateTime from resources left join (select dateadd(d,n1.n+n3.n*10+n2.n*100, @StartDateTime) as Date from (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n1, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n2, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n3) as dates on 1=1 left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,dates.date)=resourceavailability.weekday and (datepart(wk,dates.date)-resourceavailability.startweek) % resourceavailability.intervall=0 left join resourceunavailability on (resourceunavailability.resourceid is null or resources.resourceid=resourceunavailability.resourceid) and date + starttime>=resourceunavailability.StartDateTime and date + starttime<=resourceunavailability.stopDateTime left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and date + starttime>=resourceallocations.StartDateTime and date + starttime<=resourceallocations.StopDateTime where resourceavailability.starttime is not null and resourceunavailability.StartdateTime is null and resourceallocations.StartDateTime is null" & resourceString

		'union available unavailability end dates
		command.CommandText &= " union select resources.resourceid, resourceunavailability.StopDateTime from resources left join resourceunavailability on resources.resourceid=resourceunavailability.resourceid or resourceunavailability.resourceid is null left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,resourceunavailability.StopDateTime)=resourceavailability.weekday and (datepart(wk,resourceunavailability.StopDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0 left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and ResourceUnavailability.StopDateTime>=resourceallocations.StartDateTime and ResourceUnavailability.StopDateTime<=resourceallocations.StopDateTime where resourceunavailability.StopDateTime-floor(cast(resourceunavailability.StopDateTime as float))>resourceavailability.StartTime and resourceunavailability.StopDateTime-floor(cast(resourceunavailability.StopDateTime as float))<resourceavailability.StopTime and resourceAllocationID is null and resourceunavailability.StopDateTime>=@StartDateTime" & resourceString

		'union available allocation end dates
		command.CommandText &= " union select ResourceAllocations.ResourceID, ResourceAllocations.StopDateTime from ResourceAllocations left join resourceavailability on (resourceavailability.resourceid is null or ResourceAllocations.resourceid=resourceavailability.Resourceid) and datepart(dw,ResourceAllocations.StopDateTime)=resourceavailability.weekday and (datepart(wk,ResourceAllocations.StopDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0 left join resourceunavailability on (resourceunavailability.Resourceid is null or resourceallocations.resourceid=resourceunavailability.resourceid) and resourceallocations.StopDateTime>=resourceunavailability.StartDateTime and resourceallocations.StopDateTime<=resourceunavailability.StopDateTime where resourceallocations.StopDateTime-floor(cast(resourceallocations.StopDateTime as float))>resourceavailability.StartTime and resourceallocations.StopDateTime-floor(cast(resourceallocations.StopDateTime as float))<resourceavailability.StopTime and resourceunavailability.startdatetime is null and ResourceAllocations.StopDateTime>=@StartDateTime" & allocationResourceString & ")"
		' AvailableStop mirrors AvailableStart with stop points: each day's availability stop
		' time, and the starts of unavailabilities and allocations. An availability row applies to
		' a date when its weekday matches and the week number minus startweek is a multiple of
		' intervall, so startweek 2 with intervall 2 applies in weeks 2, 4 and 6. Subtracting
		' floor(cast(x as float)) from a datetime leaves its time of day, which is then compared
		' with StartTime and StopTime.
		command.CommandText &= " as AvailableStart left join"

		'select possible stopdatetimes
		command.CommandText &= " (select resources.resourceid, date + stoptime as StopDateTime from resources left join (select dateadd(d,n1.n+n3.n*10+n2.n*100, @StartDateTime) as Date from (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n1, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n2, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n3) as dates on 1=1 left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,dates.date)=resourceavailability.weekday and (datepart(wk,dates.date)-resourceavailability.startweek) % resourceavailability.intervall=0 left join resourceunavailability on (resourceunavailability.resourceid is null or resources.resourceid=resourceunavailability.resourceid) and date + stoptime>=resourceunavailability.StartDateTime and date + stoptime<=resourceunavailability.stopDateTime left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and date + stoptime>=resourceallocations.StartDateTime and date + stoptime<=resourceallocations.StopDateTime where resourceavailability.stoptime is not null and resourceunavailability.stopdatetime is null and resourceallocations.stopdatetime is null" & resourceString

		'union available unavailability start dates
		command.CommandText &= " union select resources.resourceid, resourceunavailability.StartDateTime from resources left join resourceunavailability on resources.resourceid=resourceunavailability.resourceid or resourceunavailability.resourceid is null left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,resourceunavailability.StartDateTime)=resourceavailability.weekday and (datepart(wk,resourceunavailability.StartDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0 left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and ResourceUnavailability.StartDateTime>=resourceallocations.StartDateTime and ResourceUnavailability.StartDateTime<=resourceallocations.StopDateTime where resourceunavailability.StartDateTime-floor(cast(resourceunavailability.StartDateTime as float))>resourceavailability.StartTime and resourceunavailability.StartDateTime-floor(cast(resourceunavailability.StartDateTime as float))<resourceavailability.StopTime and resourceAllocationID is null and resourceunavailability.StartDateTime>=@StartDateTime" & resourceString

		'union available allocation start dates
		command.CommandText &= " union select ResourceAllocations.ResourceID, ResourceAllocations.StartDateTime from ResourceAllocations left join resourceavailability on (resourceavailability.resourceid is null or ResourceAllocations.resourceid=resourceavailability.Resourceid) and datepart(dw,ResourceAllocations.StartDateTime)=resourceavailability.weekday and (datepart(wk,ResourceAllocations.StartDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0 left join resourceunavailability on (resourceunavailability.Resourceid is null or resourceallocations.resourceid=resourceunavailability.resourceid) and resourceallocations.StartDateTime>=resourceunavailability.StartDateTime and resourceallocations.StartDateTime<=resourceunavailability.StopDateTime where resourceallocations.StartDateTime-floor(cast(resourceallocations.StartDateTime as float))>resourceavailability.StartTime and resourceallocations.StartDateTime-floor(cast(resourceallocations.StartDateTime as float))<resourceavailability.StopTime and resourceunavailability.startdatetime is null and ResourceAllocations.StartDateTime>=@StartDateTime" & allocationResourceString & ")"
		' Each start is joined to every stop of the same resource at or after it; grouping then
		' keeps the earliest such stop, so each gap ends at the first blocking point.
		command.CommandText &= " as AvailableStop on AvailableStart.ResourceID=AvailableStop.ResourceID and AvailableStop.StopDateTime>=AvailableStart.StartDateTime"

		'add filters etc
		command.CommandText &= " group by AvailableStart.ResourceID, AvailableStart.StartDateTime"
		' Example: a start at 09:00 whose earliest stop is 12:00 gives 180 minutes and passes a
		' 120-minute @Duration, while a stop at 10:30 gives 90 and is dropped.
		command.CommandText &= " having datediff(mi,AvailableStart.StartDateTime,min(AvailableStop.StopDateTime))>=@Duration" & weekdayString
		' Ordering by start before TOP makes the returned rows the earliest gaps across all
		' requested resources taken together, not per resource.
		command.CommandText &= " order by AvailableStart.StartDateTime"

		connection.Open()
		result = New List(Of ResourceAvailability)

		' Column 0 is the resource ID, column 1 the gap start and column 2 the length in minutes;
		' each row becomes a new Resource built from the ID alone.
		sqlreader = command.ExecuteReader
		If sqlreader.HasRows Then
			While sqlreader.Read
				' A null start or length is stored as Nothing, which gives DateTime.MinValue or a
				' zero TimeSpan.
				If sqlreader.IsDBNull(2) Then
					If sqlreader.IsDBNull(1) Then
						result.Add(New ResourceAvailability(New Resource(sqlreader.GetInt32(0)), Nothing, Nothing))
					Else
						result.Add(New ResourceAvailability(New Resource(sqlreader.GetInt32(0)), sqlreader.GetDateTime(1), Nothing))
					End If
				Else
					If sqlreader.IsDBNull(1) Then
						result.Add(New ResourceAvailability(New Resource(sqlreader.GetInt32(0)), Nothing, TimeSpan.FromMinutes(sqlreader.GetDecimal(2))))
					Else
						result.Add(New ResourceAvailability(New Resource(sqlreader.GetInt32(0)), sqlreader.GetDateTime(1), TimeSpan.FromMinutes(sqlreader(2))))
					End If
				End If
			End While
		End If
		connection.Close()
		Return result
	End Function

	''' <summary>
	''' Returns the ID of one resource with no allocation overlapping the window, or 0 when every
	''' resource is blocked, because a missing scalar converts to 0 for an Integer.
	''' </summary>
	Public Shared Function FindNextAvailableResourceID(ByVal StartDateTime As DateTime?, ByVal StopDateTime As DateTime?) As Integer
		Dim connection As New SqlClient.SqlConnection(Database.CurrentDatabase)
		Dim command As SqlClient.SqlCommand = connection.CreateCommand
		Dim result As Integer

		command.Parameters.AddWithValue("StopDateTime", ObjectBase.NothingToDBNull(StopDateTime))
		command.Parameters.AddWithValue("StartDateTime", ObjectBase.NothingToDBNull(StartDateTime))

		'compose command
		command.CommandText = "select top 1 Resources.ResourceID from resources"
		' The overlap conditions sit in the join, so a resource keeps a null allocation ID only
		' when no allocation overlaps it; a null @StopDateTime makes the window open-ended. With
		' no ORDER BY, the server may return any qualifying resource.
		command.CommandText &= " left join ResourceAllocations on Resources.ResourceID=ResourceAllocations.ResourceID and (StartDateTime<@StopDateTime or @StopDateTime is null) and (StopDateTime>@StartDateTime or StopDateTime is null) where resourceallocations.resourceallocationid is null"

		connection.Open()
		result = command.ExecuteScalar
		connection.Close()
		Return result
	End Function
#End Region

End Class
