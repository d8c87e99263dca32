''' <summary>
''' Hands out the next serial number for an article. Each article has one row in the snseries table:
''' numbertype picks the scheme, and the serialnumber column holds either a running counter (type 0)
''' or the length of a random code (types 1 to 3). GetNextSerialNumber reads that row and builds a
''' candidate, then asks CheckIfSoldBefore whether the serialnumbers table already has it and tries
''' again if so. GenerateRandomCharacters builds the random codes from one shared Random. When an
''' article has no row yet, the StartNumberNeeded event asks a subscriber for a start value and
''' type, and a new row is inserted. An empty string means no number could be given.
''' </summary>
Public Class SNSerie
   ''' <summary>
   ''' Filled in by a StartNumberNeeded handler. For type 0, number is the first counter value; for
   ''' types 1 to 3, it is the code length. It is only used when it is above zero.
   ''' </summary>
   Public Class StartNumberNeededEventArgs
      Inherits EventArgs

      Public Property number As Long
      Public Property numbertype As Integer
   End Class
   ''' <summary>
   ''' Raised synchronously from GetNextSerialNumber, only when the article has no snseries row. If
   ''' no handler sets number, it stays 0 and the call returns an empty string.
   ''' </summary>
   Public Event StartNumberNeeded As EventHandler(Of StartNumberNeededEventArgs)

   ''' <summary>
   ''' One generator for all instances; every random code in this class draws from it.
   ''' </summary>
   Private Shared ReadOnly Rnd As New Random

   Public Function GetNextSerialNumber(ByVal Article As Article) As String
      'Serietyp
      ' 0 = Løbenummer
      ' 1 = Tal tilfældig
      ' 2 = Karakter tilfældig
      ' 3 = Tal og karakterer

      If Article Is Nothing Then
         ' A missing article yields an empty string without touching the database.
         Return String.Empty
      End If

      Using SqlConnection As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
         Using Cmd As SqlClient.SqlCommand = SqlConnection.CreateCommand
            Cmd.Parameters.AddWithValue("ArticleID", Article.ID)
            Cmd.CommandText = "Select serialnumber, numbertype from snseries where articleid=@articleid"
            SqlConnection.Open()
            ' The reader holds this connection, so it must be closed before the same command runs
            ' an update or insert on it.
            Using R As SqlClient.SqlDataReader = Cmd.ExecuteReader
               If R.Read Then
                  ' Column 1 is numbertype; a value outside 0 to 3 gives an empty string.
                  Select Case R.GetInt32(1)
                     Case 0
                        Dim L As Long
                        ' For type 0 the stored value is the last number handed out. If it does
                        ' not parse as a whole number, the call returns empty and leaves the row
                        ' unchanged.
                        If Long.TryParse(R.GetString(0), L) Then
                           L = L + 1
                           ' Closed before the loop because the update below reuses this
                           ' connection.
                           R.Close()
                           Dim TryCount As Integer = 10
                           ' Steps past numbers already recorded as sold, at most 10 extra steps.
                           ' For example, stored 41 with 42 and 43 sold gives 44, which is written
                           ' back and returned.
                           Do While CheckIfSoldBefore(Article, CStr(L)) AndAlso TryCount > 0
                              L += 1
                              TryCount -= 1
                           Loop
                           Cmd.Parameters.AddWithValue("SerialNumber", L)
                           Cmd.CommandText = "Update snseries set serialnumber=@serialnumber where articleid=@articleid"
                           ' Stores the number being returned, so the next call continues from it.
                           Cmd.ExecuteNonQuery()
                           Return CStr(L)
                        Else
                           Return String.Empty
                        End If
                     Case 1
                        Dim L As Long
                        ' Here the stored value is the code length, not a counter; for example, 6
                        ' gives a six-digit code. Nothing is written back, so the row keeps its
                        ' length.
                        If Long.TryParse(R.GetString(0), L) Then
                           ' L is passed to an Integer parameter, so a stored length beyond
                           ' Integer range raises an overflow error instead of returning.
                           Dim S As String = GenerateRandomCharacters(L, "0123456789")
                           Dim TryCount As Integer = 10
                           ' Draws a new code while the candidate already exists in serialnumbers,
                           ' up to 10 redraws. When the counter is used up, an empty string is
                           ' returned.
                           Do While CheckIfSoldBefore(Article, S) AndAlso TryCount > 0
                              S = GenerateRandomCharacters(L, "0123456789")
                              TryCount -= 1
                           Loop
                           If TryCount = 0 Then
                              Return String.Empty
                           Else
                              Return S
                           End If
                        Else
                           Return String.Empty
                        End If
                     Case 2
                        Dim L As Long
                        If Long.TryParse(R.GetString(0), L) Then
                           ' Mixed-case letters and digits; the sold check and retry limit work as
                           ' for the digit-only scheme.
                           Dim S As String = GenerateRandomCharacters(L, "abcdefghijklmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                           Dim TryCount As Integer = 10
                           Do While CheckIfSoldBefore(Article, S) AndAlso TryCount > 0
                              S = GenerateRandomCharacters(L, "abcdefghijklmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                              TryCount -= 1
                           Loop
                           If TryCount = 0 Then
                              Return String.Empty
                           Else
                              Return S
                           End If
                        Else
                           Return String.Empty
                        End If
                     Case 3
                        Dim L As Long
                        If Long.TryParse(R.GetString(0), L) Then
                           ' Upper-case letters and digits, with the same sold check and retry
                           ' limit.
                           Dim S As String = GenerateRandomCharacters(L, "ABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                           Dim TryCount As Integer = 10
                           Do While CheckIfSoldBefore(Article, S) AndAlso TryCount > 0
                              S = GenerateRandomCharacters(L, "ABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                              TryCount -= 1
                           Loop
                           If TryCount = 0 Then
                              Return String.Empty
                           Else
                              Return S
                           End If
                        Else
                           Return String.Empty
                        End If
                     Case Else
                        Return String.Empty
                  End Select
               Else
                  ' No snseries row yet, so the subscriber decides the start value and the scheme.
                  Dim Ev As New StartNumberNeededEventArgs

                  RaiseEvent StartNumberNeeded(Me, Ev)
                  ' Zero or a negative number means no start value was supplied.
                  If Ev.number > 0 Then
                     Select Case Ev.numbertype
                        Case 0
                           R.Close()
                           ' For a counter, the start value itself is returned and stored. For
                           ' example, 1000 returns "1000", and the next call reads that row and
                           ' returns "1001".
                           Cmd.Parameters.AddWithValue("SerialNumber", Ev.number.ToString)
                           Cmd.CommandText = "Insert snseries (articleid, serialnumber) values (@articleid, @serialnumber)"
                           Cmd.ExecuteNonQuery()
                           Return CStr(Ev.number)
                        Case 1
                           ' For random types the event number is a length. The row stores that
                           ' length and the type, not the generated code.
                           Dim Serial As String = GenerateRandomCharacters(Ev.number, "0123456789")
                           Dim TryCount As Integer = 10
                           Do While CheckIfSoldBefore(Article, Serial) AndAlso TryCount > 0
                              Serial = GenerateRandomCharacters(Ev.number, "0123456789")
                              TryCount -= 1
                           Loop
                           If TryCount = 0 Then
                              Return String.Empty
                           Else
                              ' Closed only after the retries, which use their own connections,
                              ' because the insert reuses this connection.
                              R.Close()
                              Cmd.Parameters.AddWithValue("serialNumber", Ev.number.ToString)
                              Cmd.Parameters.AddWithValue("numbertype", Ev.numbertype)
                              Cmd.CommandText = "Insert snseries (articleid, serialnumber, numbertype) values (@articleid, @serialnumber, @numbertype)"
                              Cmd.ExecuteNonQuery()
                              Return Serial
                           End If
                        Case 2
                           Dim S As String = GenerateRandomCharacters(Ev.number, "abcdefghijklmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                           Dim TryCount As Integer = 10
                           Do While CheckIfSoldBefore(Article, S) AndAlso TryCount > 0
                              S = GenerateRandomCharacters(Ev.number, "abcdefghijklmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                              TryCount -= 1
                           Loop
                           If TryCount = 0 Then
                              Return String.Empty
                           Else
                              R.Close()
                              Cmd.Parameters.AddWithValue("serialNumber", Ev.number.ToString)
                              Cmd.Parameters.AddWithValue("numbertype", Ev.numbertype)
                              Cmd.CommandText = "Insert snseries (articleid, serialnumber, numbertype) values (@articleid, @serialnumber, @numbertype)"
                              Cmd.ExecuteNonQuery()
                              Return S
                           End If
                        Case 3
                           Dim S As String = GenerateRandomCharacters(Ev.number, "ABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                           Dim TryCount As Integer = 10
                           Do While CheckIfSoldBefore(Article, S) AndAlso TryCount > 0
                              S = GenerateRandomCharacters(Ev.number, "ABCDEFGHJKLMNPQRSTUVQXYZ123456789")
                              TryCount -= 1
                           Loop
                           If TryCount = 0 Then
                              Return String.Empty
                           Else
                              R.Close()
                              Cmd.Parameters.AddWithValue("serialNumber", Ev.number.ToString)
                              Cmd.Parameters.AddWithValue("numbertype", Ev.numbertype)
                              Cmd.CommandText = "Insert snseries (articleid, serialnumber, numbertype) values (@articleid, @serialnumber, @numbertype)"
                              Cmd.ExecuteNonQuery()
                              Return S
                           End If
                     End Select
                  Else
                     Return String.Empty
                  End If
               End If
            End Using
         End Using
      End Using
   End Function

   ''' <summary>
   ''' Opens its own connection for each check, so it can run while GetNextSerialNumber still has a
   ''' reader open. The query yields 1 or 0, which CBool turns into True or False.
   ''' </summary>
   Private Function CheckIfSoldBefore(ByVal Article As Article, ByVal serialNo As String) As Boolean
      Using SqlConnection As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
         Using Cmd As SqlClient.SqlCommand = SqlConnection.CreateCommand
            Cmd.Parameters.AddWithValue("ArticleID", Article.ID)
            Cmd.Parameters.AddWithValue("SerialNumber", serialNo)
            Cmd.CommandText = "select case when exists (select * from serialnumbers where articleid=@ArticleId and serialnumber=@SerialNumber) then 1 else 0 end"
            SqlConnection.Open()
            Return CBool(Cmd.ExecuteScalar)
         End Using
      End Using
   End Function

   ''' <summary>
   ''' Picks each of the length characters independently from characters using the shared Rnd.
   ''' Next(n) returns 0 to n-1, so every index is in range. A length of zero gives an empty string;
   ''' a negative length makes the StringBuilder constructor throw.
   ''' </summary>
   Private Function GenerateRandomCharacters(ByVal length As Integer, ByVal characters As String) As String
      Dim sb As New Text.StringBuilder(length)
      For I = 1 To length
         sb.Append(characters(Rnd.[Next](characters.Length)))
      Next
      Return sb.ToString
   End Function

End Class
