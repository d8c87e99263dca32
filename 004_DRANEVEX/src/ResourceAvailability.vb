' Answers scheduling questions by building SQL Server queries against the resourceallocations,
' resourceavailability and resourceunavailability tables. Each shared function opens and closes
' its own connection from PELLANOR.Database.CurrentDatabase. CheckAvailability counts the bookings
' that overlap a requested period for one resource. FindNextAvailability unions candidate start
' and stop moments drawn from weekly availability rules, unavailability periods and bookings, then
' pairs each start with the nearest following stop and keeps the gaps that are long enough.
' FindNextAvailableResourceID picks a resource with no overlapping booking, and instances of the
' class only carry FindNextAvailability results.
Imports System.Data.SqlClient

Public Class ResourceAvailability
    ''' <summary>
    ''' One search result, set once in the constructor and exposed read-only. Duration is the whole
    ''' free gap that was found, which can be longer than the duration asked for.
    ''' </summary>
    Private mResource As Resource
    Private mStartDateTime As Date
    Private mDuration As TimeSpan

    Public Sub New(ByVal Resource As Resource, ByVal StartDateTime As Date, ByVal Duration As TimeSpan)
        mResource = Resource
        mStartDateTime = StartDateTime
        mDuration = Duration
    End Sub
    Public ReadOnly Property Resource As Resource
        Get
            Return mResource
        End Get
    End Property
    Public ReadOnly Property StartDateTime As Date
        Get
            Return mStartDateTime
        End Get
    End Property
    Public ReadOnly Property Duration As TimeSpan
        Get
            Return mDuration
        End Get
    End Property
    ''' <summary>
    ''' Returns True when no booking of the resource overlaps the requested period. A booking with a
    ''' null StopDateTime is open-ended and blocks every request that stops after its start.
    ''' </summary>
    Public Shared Function CheckAvailability(Resource As Resource, StartDate As Date, Stopdate As Date?, Duration As TimeSpan) As Boolean
        ' When no stop is given the period is StartDate plus Duration. When a stop is given,
        ' Duration is ignored.
        If Stopdate Is Nothing Then Stopdate = StartDate + Duration
        Dim db As New SqlConnection(PELLANOR.Database.CurrentDatabase), cmd As SqlCommand = db.CreateCommand
        ' The overlap test uses strict comparisons, so back-to-back periods don't clash. A booking
        ' from 10:00 to 11:00 and a 30-minute request at 11:00 give 10:00<11:30 true but
        ' 11:00>11:00 false, so the count is 0 and the slot is free.
        cmd.CommandText = "select count(ResourceAllocationID) from resourceallocations where ResourceID=@ResourceID and StartDateTime<@StopDateTime and (StopDateTime>@StartDateTime or StopDateTime is null)"
        cmd.Parameters.AddWithValue("ResourceID", Resource.ID)
        cmd.Parameters.AddWithValue("StartDateTime", StartDate)
        cmd.Parameters.AddWithValue("StopDateTime", Stopdate)
        db.Open()
        ' count always returns exactly one row, so the scalar is never empty.
        Dim num As Integer = cmd.ExecuteScalar
        db.Close()
        If num = 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns up to NumOfResults free gaps ordered by start time. An empty Resources list means
    ''' all resources, and an empty WeekDays list means any weekday.
    ''' </summary>
    Public Shared Function FindNextAvailability(ByVal Resources As List(Of Resource), ByVal StartDateTime As Date?, ByVal Duration As TimeSpan, ByVal WeekDays As List(Of DayOfWeek), ByVal NumOfResults As Integer) As List(Of ResourceAvailability)
        Dim db As New SqlConnection(PELLANOR.Database.CurrentDatabase), cmd As SqlCommand = db.CreateCommand
        If StartDateTime Is Nothing Then StartDateTime = Now
        Dim ResourceCriteria, AllocationCriteria, WeekDayCriteria As String
        ResourceCriteria = String.Empty
        AllocationCriteria = String.Empty
        WeekDayCriteria = String.Empty
        ' Zero or negative counts become 1, and the value is written into TOP as literal text.
        If NumOfResults < 1 Then NumOfResults = 1
        ' IDs are written into the SQL text. Two strings are built because the third branch of
        ' each union reads ResourceAllocations rather than Resources. For example, IDs 3 and 7
        ' give " and Resources.ResourceID in (3,7)".
        If Resources.Count > 1 Then
            ResourceCriteria = " and Resources.ResourceID in (" & Resources(0).ID
            AllocationCriteria = " and ResourceAllocations.ResourceID in (" & Resources(0).ID
            For i = 1 To Resources.Count - 1
                ResourceCriteria &= "," & Resources(i).ID
                AllocationCriteria &= "," & Resources(i).ID
            Next
            ResourceCriteria &= ")"
            AllocationCriteria &= ")"
        ElseIf Resources.Count = 1 Then
            ResourceCriteria = " and Resources.ResourceID=" & Resources(0).ID
            AllocationCriteria = " and ResourceAllocations.ResourceID=" & Resources(0).ID
        End If
        ' DayOfWeek counts Sunday as 0, while datepart(dw) counts Sunday as 1 when the server's
        ' week starts on Sunday, hence the +1. Monday and Wednesday give "in (2,4)". The filter
        ' lands in the HAVING clause and tests the candidate start.
        If WeekDays.Count > 1 Then
            WeekDayCriteria = " and datepart(dw,AvailableStart.StartDateTime) in (" & WeekDays(0) + 1
            For Index = 1 To WeekDays.Count - 1
                WeekDayCriteria &= "," & WeekDays(Index) + 1
            Next
            WeekDayCriteria &= ")"
        ElseIf WeekDays.Count = 1 Then
            WeekDayCriteria = " and datepart(dw,AvailableStart.StartDateTime) = " & WeekDays(0) + 1
        End If
        ' datediff(mi) yields whole minutes, so a 90.5-minute request needs a gap of at least 91
        ' minutes.
        cmd.Parameters.AddWithValue("Duration", Duration.TotalMinutes)
        cmd.Parameters.AddWithValue("StartDateTime", StartDateTime)
        cmd.Parameters.AddWithValue("NumOfResults", NumOfResults)
        cmd.CommandText = "select top " & NumOfResults & " AvailableStart.ResourceID, AvailableStart.StartDateTime, datediff(mi,AvailableStart.StartDateTime,min(AvailableStop.StopDateTime)) from"
        ' First start branch: for each resource and day, the day plus a matching rule's start
        ' time. It is kept only when no unavailability period or booking covers that moment.
        cmd.CommandText += " (select resources.resourceid, date + starttime as StartDateTime from resources"
        ' Three digit tables cross-join to the numbers 0 to 999, each added as days to
        ' @StartDateTime. Window starts more than 999 days out never come from this branch.
        cmd.CommandText += " left join (select dateadd(d,n1.n+n3.n*10+n2.n*100, @StartDateTime) as Date from (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n1, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n2, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n3) as dates on 1=1"
        ' A rule with a null resourceid applies to every resource. A rule matches when the weekday
        ' is equal and the week number minus startweek is a multiple of intervall; for example,
        ' intervall 2 with startweek 10 matches weeks 10, 12 and 14.
        cmd.CommandText += " left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,dates.date)=resourceavailability.weekday and (datepart(wk,dates.date)-resourceavailability.startweek) % resourceavailability.intervall=0"
        cmd.CommandText += " left join resourceunavailability on (resourceunavailability.resourceid is null or resources.resourceid=resourceunavailability.resourceid) and date + starttime>=resourceunavailability.StartDateTime and date + starttime<=resourceunavailability.stopDateTime"
        cmd.CommandText += " left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and date + starttime>=resourceallocations.StartDateTime and date + starttime<=resourceallocations.StopDateTime"
        ' The IS NULL tests turn the left joins into exclusions. Only rows that have a rule and no
        ' covering unavailability period or booking survive.
        cmd.CommandText += " where resourceavailability.starttime is not null and resourceunavailability.StartdateTime is null and resourceallocations.StartDateTime is null" & ResourceCriteria
        ' Second start branch: the end of an unavailability period counts as a start when it falls
        ' inside an availability window on a matching day and no booking covers it.
        cmd.CommandText += " union select resources.resourceid, resourceunavailability.StopDateTime from resources"
        cmd.CommandText += " left join resourceunavailability on resources.resourceid=resourceunavailability.resourceid or resourceunavailability.resourceid is null"
        cmd.CommandText += " left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,resourceunavailability.StopDateTime)=resourceavailability.weekday and (datepart(wk,resourceunavailability.StopDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0"
        cmd.CommandText += " left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and ResourceUnavailability.StopDateTime>=resourceallocations.StartDateTime and ResourceUnavailability.StopDateTime<=resourceallocations.StopDateTime"
        ' Subtracting floor(cast(x as float)) strips the whole days from a datetime, leaving the
        ' time of day to compare with the rule's StartTime and StopTime. Both bounds are strict.
        cmd.CommandText += " where resourceunavailability.StopDateTime-floor(cast(resourceunavailability.StopDateTime as float))>resourceavailability.StartTime and resourceunavailability.StopDateTime-floor(cast(resourceunavailability.StopDateTime as float))<resourceavailability.StopTime and resourceAllocationID is null and resourceunavailability.StopDateTime>=@StartDateTime" & ResourceCriteria
        ' Third start branch: the end of a booking is a start candidate under the same window
        ' test, unless an unavailability period covers it.
        cmd.CommandText += " union select ResourceAllocations.ResourceID, ResourceAllocations.StopDateTime from ResourceAllocations"
        cmd.CommandText += " left join resourceavailability on (resourceavailability.resourceid is null or ResourceAllocations.resourceid=resourceavailability.Resourceid) and datepart(dw,ResourceAllocations.StopDateTime)=resourceavailability.weekday and (datepart(wk,ResourceAllocations.StopDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0"
        cmd.CommandText += " left join resourceunavailability on (resourceunavailability.Resourceid is null or resourceallocations.resourceid=resourceunavailability.resourceid) and resourceallocations.StopDateTime>=resourceunavailability.StartDateTime and resourceallocations.StopDateTime<=resourceunavailability.StopDateTime"
        cmd.CommandText += " where resourceallocations.StopDateTime-floor(cast(resourceallocations.StopDateTime as float))>resourceavailability.StartTime and resourceallocations.StopDateTime-floor(cast(resourceallocations.StopDateTime as float))<resourceavailability.StopTime and resourceunavailability.startdatetime is null and ResourceAllocations.StopDateTime>=@StartDateTime" & AllocationCriteria & ")"
        ' AvailableStop mirrors AvailableStart. Window stop times, unavailability starts and
        ' booking starts each end a free gap.
        cmd.CommandText += " as AvailableStart left join"
        cmd.CommandText += " (select resources.resourceid, date + stoptime as StopDateTime from resources"
        cmd.CommandText += " left join (select dateadd(d,n1.n+n3.n*10+n2.n*100, @StartDateTime) as Date from (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n1, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n2, (select 0 as n union select 1 union select 2 union select 3 union select 4 union select 5 union select 6 union select 7 union select 8 union select 9) as n3) as dates on 1=1"
        cmd.CommandText += " left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,dates.date)=resourceavailability.weekday and (datepart(wk,dates.date)-resourceavailability.startweek) % resourceavailability.intervall=0"
        cmd.CommandText += " left join resourceunavailability on (resourceunavailability.resourceid is null or resources.resourceid=resourceunavailability.resourceid) and date + stoptime>=resourceunavailability.StartDateTime and date + stoptime<=resourceunavailability.stopDateTime"
        cmd.CommandText += " left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and date + stoptime>=resourceallocations.StartDateTime and date + stoptime<=resourceallocations.StopDateTime"
        cmd.CommandText += " where resourceavailability.stoptime is not null and resourceunavailability.stopdatetime is null and resourceallocations.stopdatetime is null" & ResourceCriteria
        cmd.CommandText += " union select resources.resourceid, resourceunavailability.StartDateTime from resources"
        cmd.CommandText += " left join resourceunavailability on resources.resourceid=resourceunavailability.resourceid or resourceunavailability.resourceid is null"
        cmd.CommandText += " left join resourceavailability on (resourceavailability.resourceid is null or resources.resourceid=resourceavailability.Resourceid) and datepart(dw,resourceunavailability.StartDateTime)=resourceavailability.weekday and (datepart(wk,resourceunavailability.StartDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0"
        cmd.CommandText += " left join resourceallocations on (resources.resourceid=resourceallocations.resourceid) and ResourceUnavailability.StartDateTime>=resourceallocations.StartDateTime and ResourceUnavailability.StartDateTime<=resourceallocations.StopDateTime"
        cmd.CommandText += " where resourceunavailability.StartDateTime-floor(cast(resourceunavailability.StartDateTime as float))>resourceavailability.StartTime and resourceunavailability.StartDateTime-floor(cast(resourceunavailability.StartDateTime as float))<resourceavailability.StopTime and resourceAllocationID is null and resourceunavailability.StartDateTime>=@StartDateTime" & ResourceCriteria
        cmd.CommandText += " union select ResourceAllocations.ResourceID, ResourceAllocations.StartDateTime from ResourceAllocations"
        cmd.CommandText += " left join resourceavailability on (resourceavailability.resourceid is null or ResourceAllocations.resourceid=resourceavailability.Resourceid) and datepart(dw,ResourceAllocations.StartDateTime)=resourceavailability.weekday and (datepart(wk,ResourceAllocations.StartDateTime)-resourceavailability.startweek) % resourceavailability.intervall=0"
        cmd.CommandText += " left join resourceunavailability on (resourceunavailability.Resourceid is null or resourceallocations.resourceid=resourceunavailability.resourceid) and resourceallocations.StartDateTime>=resourceunavailability.StartDateTime and resourceallocations.StartDateTime<=resourceunavailability.StopDateTime"
        cmd.CommandText += " where resourceallocations.StartDateTime-floor(cast(resourceallocations.StartDateTime as float))>resourceavailability.StartTime and resourceallocations.StartDateTime-floor(cast(resourceallocations.StartDateTime as float))<resourceavailability.StopTime and resourceunavailability.startdatetime is null and ResourceAllocations.StartDateTime>=@StartDateTime" & AllocationCriteria & ")"
        ' Each start is paired with every stop of the same resource at or after it. Grouping by
        ' start and taking min gives the nearest stop, which closes the gap.
        cmd.CommandText += " as AvailableStop on AvailableStart.ResourceID=AvailableStop.ResourceID and AvailableStop.StopDateTime>=AvailableStart.StartDateTime"
        cmd.CommandText += " group by AvailableStart.ResourceID, AvailableStart.StartDateTime"
        ' Take a window of 08:00–17:00 and a booking of 09:00–10:00. This gives starts at 08:00
        ' and 10:00 and stops at 09:00 and 17:00. 08:00 pairs with 09:00 for 60 minutes and 10:00
        ' pairs with 17:00 for 420, so a 90-minute request returns only 10:00.
        cmd.CommandText += " having datediff(mi,AvailableStart.StartDateTime,min(AvailableStop.StopDateTime))>=@Duration" & WeekDayCriteria
        cmd.CommandText += " order by AvailableStart.StartDateTime"
        db.Open()
        Dim ResourceAllocationList As New List(Of ResourceAvailability), Result As SqlDataReader = cmd.ExecuteReader
        If Result.HasRows Then
            While Result.Read
                ' A null column becomes Nothing, which gives Date.MinValue for a Date and
                ' TimeSpan.Zero for a TimeSpan.
                If Result.IsDBNull(2) Then
                    If Result.IsDBNull(1) Then
                        ' New Resource receives only the ID read from column 0.
                        ResourceAllocationList.Add(New ResourceAvailability(New Resource(Result.GetInt32(0)), Nothing, Nothing))
                    Else
                        ResourceAllocationList.Add(New ResourceAvailability(New Resource(Result.GetInt32(0)), Result.GetDateTime(1), Nothing))
                    End If
                Else
                    If Result.IsDBNull(1) Then
                        ResourceAllocationList.Add(New ResourceAvailability(New Resource(Result.GetInt32(0)), Nothing, TimeSpan.FromMinutes(Result.GetDecimal(2))))
                    Else
                        ResourceAllocationList.Add(New ResourceAvailability(New Resource(Result.GetInt32(0)), Result.GetDateTime(1), TimeSpan.FromMinutes(Result(2))))
                    End If
                End If
            End While
        End If
        db.Close()
        Return ResourceAllocationList
    End Function
    ''' <summary>
    ''' Returns the ID of a resource with no booking overlapping the period, using the same strict
    ''' overlap test as CheckAvailability.
    ''' </summary>
    Public Shared Function FindNextAvailableResourceID(StartDateTime As Date?, StopDateTime As Date?) As Integer
        Dim db As New SqlConnection(PELLANOR.Database.CurrentDatabase), cmd As SqlCommand = db.CreateCommand
        cmd.Parameters.AddWithValue("StopDateTime", PELLANOR.ObjectBase.NothingToDBNull(StopDateTime))
        cmd.Parameters.AddWithValue("StartDateTime", PELLANOR.ObjectBase.NothingToDBNull(StartDateTime))
        cmd.CommandText = "select top 1 Resources.ResourceID from resources"
        ' The period test sits in the join condition, so a resource whose bookings all lie outside
        ' the period joins to nothing and passes the IS NULL filter. A null @StopDateTime leaves
        ' the period open at its end. With no ORDER BY, the server decides which free resource TOP
        ' 1 returns.
        cmd.CommandText &= " left join ResourceAllocations on Resources.ResourceID=ResourceAllocations.ResourceID and (StartDateTime<@StopDateTime or @StopDateTime is null) and (StopDateTime>@StartDateTime or StopDateTime is null) where resourceallocations.resourceallocationid is null"
        db.Open()
        ' When no resource is free, ExecuteScalar returns Nothing, which converts to 0.
        Dim ResourceID As Integer = cmd.ExecuteScalar
        db.Close()
        Return ResourceID

    End Function
End Class
