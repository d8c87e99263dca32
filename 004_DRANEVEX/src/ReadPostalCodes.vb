' Parses a tab-separated postal code file into PostalCode objects, fills each county name from a
' built-in table, and calls AcceptChanges on those that pass IsValid. Progress goes out through
' the shared Status event.
Public Class ReadPostalCodes

    Public Delegate Sub StatusEventHandler(Message As String)
    Public Shared Event Status As StatusEventHandler

    Public Enum PostalCodeType
        Norwegian
    End Enum

    Public Shared Sub Read(FileName As String, PostalCodeType As PostalCodeType)

        Select Case PostalCodeType
            Case DRANEVEX.ReadPostalCodes.PostalCodeType.Norwegian
                ' Encoding.Default is the system ANSI code page, so letters such as æ, ø and å
                ' read correctly only if the file uses it.
                Dim Sr As New System.IO.StreamReader(FileName, System.Text.Encoding.Default)
                Dim CountyNameList As New Dictionary(Of Integer, String)
                Dim Parts() As String
                Dim CountyNumber As Integer

                ' Fylkesnummer, Fylkesnavn
                CountyNameList.Add(3, "Oslo")
                CountyNameList.Add(11, "Rogaland")
                CountyNameList.Add(15, "Møre og Romsdal")
                CountyNameList.Add(18, "Nordland")
                CountyNameList.Add(21, "Svalbard")
                CountyNameList.Add(22, "Jan Mayen")
                CountyNameList.Add(30, "Viken")
                CountyNameList.Add(31, "Østfold")
                CountyNameList.Add(32, "Akershus")
                CountyNameList.Add(33, "Buskerud")
                CountyNameList.Add(34, "Innlandet")
                CountyNameList.Add(38, "Vestfold og Telemark")
                CountyNameList.Add(39, "Vestfold")
                CountyNameList.Add(40, "Telemark")
                CountyNameList.Add(42, "Agder")
                CountyNameList.Add(46, "Vestland")
                CountyNameList.Add(50, "Trøndelag")
                CountyNameList.Add(54, "Troms og Finnmark")
                CountyNameList.Add(55, "Troms")
                CountyNameList.Add(56, "Finnmark")

                Dim Count As Integer
                Do Until Sr.EndOfStream
                    Parts = Sr.ReadLine.Split(Chr(9))

                    ' Lines with any other field count, blank ones included, are skipped without
                    ' being counted or reported.
                    If Parts.Length = 5 Then
                        Count += 1

                        Dim PostalCode As New PostalCode
                        PostalCode.nf = Parts(0).Trim
                        PostalCode.PostOffice = Parts(1).Trim
                        PostalCode.MunicipalityName = Parts(3).Trim
                        ' Takes the first two digits of the municipality number, so "0301" gives
                        ' "03" and county 3. TryParse writes 0 on failure, so no value from the
                        ' previous line carries over.
                        Integer.TryParse(Left(Parts(2).Trim, 2), CountyNumber)
                        ' On a miss, such as 0, VB writes the default back through the property,
                        ' leaving CountyName Nothing.
                        CountyNameList.TryGetValue(CountyNumber, PostalCode.CountyName)

                        If PostalCode.IsValid = True Then
                            PostalCode.AcceptChanges()
                        End If

                        ' Counts every parsed line, valid or not, so the third line reports "3
                        ' postnr lest".
                        RaiseEvent Status(Count & " postnr lest")
                    End If
                Loop
                Sr.Close()
                Sr = Nothing
        End Select

    End Sub

End Class
