' Connects the program to an online booking service. CreateFavourite adds a shortcut page with one
' button to the local Favourites table. UpdateBasicData sends active employees, weekly opening
' hours and the articles of the named posting groups to the service's web endpoint, one call per
' record, all with the same credentials. Failed calls do not stop the run; each one adds a
' Norwegian message to the returned list.
Imports PELLANOR
Imports DRANEVEX.no.hiptime
Public Class HipTime
    Public Shared Sub CreateFavourite()
        Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            c.Open()
            Using cmd = c.CreateCommand

                ' Takes the next page below 100 for the shared group (GroupID 0 or null) and
                ' returns it through OUTPUT: pages 1, 2 and 5 give 6, and no pages give 1.
                cmd.CommandText = "Insert into Favourites (GroupID, Page, Line, Position, Text) output inserted.page select 0, isnull(max(Page),0)+1, 0, 0, 'HIP Time' from Favourites where (GroupID=0 or GroupId is null) and page<100"
                Dim page As Integer = cmd.ExecuteScalar
                cmd.CommandText = $"Insert into Favourites (GroupID, Page, Line, Position, Text, Command, Color) values (0, {page} , 1, 1, 'Åpne booking', '%%%90,0,https://ansatt.hiptime.no' , 0)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Shared Function UpdateBasicData(bookingCompanyid As Integer, password As String, nameOfServiceGroups As String) As List(Of String)
        Dim c As New BookingEndpointService
        Dim crd As New credentials With {.bookingCompanyid = bookingCompanyid, .password = password}
        Dim msgs As New List(Of String)
        Dim ArticlePostingGroups As New SmartList(Of PostingGroup)
        For Each s As String In nameOfServiceGroups.Split("|"c)
            Dim g As New PostingGroup
            ' Single quotes are doubled before the name goes into the filter, so a name like
            ' O'Hara still matches.
            If g.Fetch($"Name='{s.Replace("'", "''")}'") Then
                ArticlePostingGroups.Add(g)
            Else
                msgs.Add($"Fant ikke hovedgruppa {s} i Galderel")
            End If
        Next

        For Each e As Employee In New SmartList(Of Employee)("EmploymentStatus is null or EmploymentStatus=0")
            Dim r As New no.hiptime.resource
            r.resourceAvailabilityType = New resourceAvailabilityType With {.webserviceid = 4, .webserviceidSpecified = True}
            r.resourceType = New resourceType With {.webserviceid = 1, .webserviceidSpecified = True}
            r.enabled = True
            r.partnerid = e.ID
            r.resourceEmployee = New resourceEmployee With {.employeeNo = e.ID}
            r.resourceEmployee.contact = New contact With {.firstName = e.Name, .phone = SMS.MakeE164Number(e.Phone, RegionalInfo.MobileNumberLength, RegionalInfo.CountryCallingCode), .contactType = 4}
            r.lastUpdated = Now
            r.lastUpdatedSpecified = True
            Dim resp = c.createOrUpdateResource(crd, r, True)
            If Not resp.ok Then
                msgs.Add($"Ansatt {e.Name} feilet: {resp.error.message}")
            End If
        Next

        Dim openingHours As New SmartList(Of OpeningHour)(True)
        Dim sevenDays As New HashSet(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}
        For Each oh As OpeningHour In openingHours
            Dim h As New openingHours
            ' OpeningHour.Weekday counts Sunday as 0, as DayOfWeek does, so Sunday is sent as 7
            ' and Monday to Saturday as 1 to 6.
            h.partnerid = If(oh.Weekday = 0, 7, oh.Weekday)
            h.dayInWeek = If(oh.Weekday = 0, 7, oh.Weekday)
            h.openFromSpecified = True
            h.openFrom = Today.Add(oh.StartTime)
            h.closesAtSpecified = True
            h.closesAt = Today.Add(oh.StopTime)
            h.lastUpdate = Now
            h.lastUpdateSpecified = True
            Dim resp = c.createOrUpdateOpeningHours(crd, h, True)
            If Not resp.ok Then
                msgs.Add($"Åpningstid {h.ToString} feilet: {resp.error.message}")
            Else
                ' A day leaves the set once any of its entries is accepted; days with no entries
                ' or only failed ones are sent again below.
                sevenDays.Remove(oh.Weekday)
            End If
        Next
        For Each d As DayOfWeek In sevenDays
            'Vi må sikre at hvert fall en åpningstid er null på dager man ikke skal ha åpent
            Dim h As New openingHours
            ' openFrom and closesAt are left unset with their Specified flags false, so this entry
            ' carries only the day.
            h.partnerid = If(d = 0, 7, d)
            h.dayInWeek = If(d = 0, 7, d)
            h.lastUpdate = Now
            h.lastUpdateSpecified = True
            Dim resp = c.createOrUpdateOpeningHours(crd, h, True)
            If Not resp.ok Then
                msgs.Add($"Klarte ikke å slette åpningstid på {d.ToString}: {resp.error.message}")
            End If
        Next
        ' This single timeslice, 30 long with order 1, is shared by every service sent below.
        Dim ts As New timeslice
        ts.timesliceType = New timesliceType With {.id = 1, .idSpecified = True}
        ts.duration = 30
        ts.order = 1
        ' Skipped when none of the names matched a posting group, so no article query runs.
        If ArticlePostingGroups.Count > 0 Then
            For Each a In New SmartList(Of Article)($"PostingGroupId in ({ArticlePostingGroups.GetIdString})")
                Dim s As New [service]
                s.name = a.Name
                s.partnerid = a.ArticleNo
                ' A category is attached only when the article has a main group, and it is sent at
                ' group level 2 with the main group's ID.
                If a.MainGroup.ID > 0 Then
                    s.category = New category With {.name = a.MainGroup.Name, .partnerid = a.MainGroup.ID, .groupLevel = 2}
                    s.category.lastUpdate = Now
                    s.category.lastUpdateSpecified = True
                    s.category.enabled = True
                End If
                s.enabled = True
                s.unitPrice = a.SalesPrice
                s.unitPriceSpecified = True
                ' Uses the posting group's first VAT rate when the group is marked as taxed, and 0
                ' otherwise.
                s.vatPercent = If(a.PostingGroup.VatTax, a.PostingGroup.Vat1.Percentage, 0)
                s.vatPercentSpecified = True
                s.timeslices = New timeslice() {ts}
                s.lastUpdate = Now
                s.lastUpdateSpecified = True

                Dim resp = c.createOrUpdateService(crd, s, True)
                If Not resp.ok Then
                    msgs.Add($"Vare {a.Name} feilet: {resp.error.message}")
                End If
            Next
        End If

        ' An empty list means that every group name matched and every call reported ok.
        Return msgs
    End Function

End Class
