''' <summary>
''' Reads a tab-separated postal code file line by line and builds a PostalCode object from each
''' line that has exactly five columns. A county name is looked up from the first two digits of the
''' third column. Only records that pass IsValid are accepted. The shared Status event reports a
''' running count after each five-column line. Only the Norwegian type is handled.
''' </summary>
Public Class ReadPostalCodes

    ''' <summary>
    ''' The event is Shared, so every subscriber hears progress from every call to Read.
    ''' </summary>
    Public Shared Event Status(ByVal Message As String)

    ''' <summary>
    ''' Read's Select Case has only this branch, so any other value makes Read return without
    ''' opening the file.
    ''' </summary>
    Public Enum PostalCodeType
        Norwegian
    End Enum

    Public Shared Sub Read(ByVal FileName As String, ByVal PostalCodeType As PostalCodeType)

        Select Case PostalCodeType
            Case PostalCodeType.Norwegian
                ' Text is decoded with Encoding.Default, so names with letters such as ø only come
                ' out right if the file matches that encoding.
                Dim StreamReader As New IO.StreamReader(FileName, Text.Encoding.Default)
                Dim Columns() As String
                Dim oPostalCode As PostalCode
                Dim CountyList As New Dictionary(Of Integer, String)
                Dim CountyNumber As Integer
                ' Counter counts only five-column lines, not every line read.
                Dim Counter As Integer

                ' http://www.bring.no/radgiver-send-postpakke-til-utlandet/de-viktigste-landene/sende-til-norge/postkodesok.html
                ' http://www.posten.no/sendpakke/Web_Shopping_B2C/pages/sendPakke/PostnummerSok.jsp

                CountyList.Add(3, "Oslo")
                CountyList.Add(11, "Rogaland")
                CountyList.Add(15, "Møre og Romsdal")
                CountyList.Add(18, "Nordland")
                CountyList.Add(21, "Svalbard")
                CountyList.Add(22, "Jan Mayen")
                CountyList.Add(30, "Viken")
                CountyList.Add(31, "Østfold")
                CountyList.Add(32, "Akershus")
                CountyList.Add(33, "Buskerud")
                CountyList.Add(34, "Innlandet")
                CountyList.Add(38, "Vestfold og Telemark")
                CountyList.Add(39, "Vestfold")
                CountyList.Add(40, "Telemark")
                CountyList.Add(42, "Agder")
                CountyList.Add(46, "Vestland")
                CountyList.Add(50, "Trøndelag")
                CountyList.Add(54, "Troms og Finnmark")
                CountyList.Add(55, "Troms")
                CountyList.Add(56, "Finnmark")

                Do Until StreamReader.EndOfStream
                    Columns = StreamReader.ReadLine().Split(New Char() {ControlChars.Tab})
                    ' Lines with any other column count are skipped silently, without raising
                    ' Status.
                    If Columns.Length = 5 Then
                        Counter += 1
                        oPostalCode = New PostalCode
                        With oPostalCode
                            .lt = Columns(0).Trim
                            .PostOffice = Columns(1).Trim
                            .MunicipalityName = Columns(3).Trim
                            ' For example, a value of "0301" gives "03", then 3, which maps to
                            ' Oslo. If parsing fails, TryParse sets CountyNumber to 0, which has
                            ' no entry.
                            Integer.TryParse(Left(Columns(2).Trim, 2), CountyNumber)
                            ' On a miss, TryGetValue writes Nothing back into CountyName through
                            ' the ByRef argument.
                            CountyList.TryGetValue(CountyNumber, .CountyName)
                            ' Records that fail IsValid are built but never accepted.
                            If .IsValid Then .AcceptChanges()

                        End With
                        RaiseEvent Status(Counter & " postnr lest")

                    End If

                Loop
                ' Close is reached only if the loop finishes without an exception.
                StreamReader.Close()

        End Select

    End Sub

End Class
