' Keeps one shared serial port and the display settings for the whole application, so Init must
' run first to set the width and the control codes and to open the port. Write and WriteSenter
' each send the home code and then one string made of two lines of exactly mWidth characters,
' passed through ToNorwegian. The delayed WriteSenter stores the lines and starts a one-shot timer
' whose handler calls the immediate WriteSenter. Any immediate write stops that timer, which
' cancels a pending delayed write. A failed send closes and drops the port until Init runs again.
Imports System.IO.Ports

Public Class Display

    Private Shared mComPort As String
    Private Shared mBaudRate As Integer
    Private Shared mWidth As Integer
    Private Shared mHomeString As String
    Private Shared mInitString As String
    Shared mSerialPort As SerialPort
    Private Shared mLine1 As String = String.Empty, mLine2 As String = String.Empty
    ''' <summary>
    ''' The timer has AutoReset False, so it fires once per Start; without a SynchronizingObject its
    ''' Elapsed event runs on a thread-pool thread.
    ''' </summary>
    Private Shared WithEvents mDelayedWriteSenterTimer As Timers.Timer
    Private Shared mDelayedWriteLine1 As String
    Private Shared mDelayedWriteLine2 As String

    Public Shared Sub Init(ComPort As String, BaudRate As Integer, Width As Integer, InitHexString As String, HomeHexString As String, HandShake As Handshake)

        mComPort = ComPort
        mBaudRate = BaudRate
        mWidth = Width
        mHomeString = GetHexString(HomeHexString)
        mInitString = GetHexString(InitHexString)

        ' An existing port is kept only if it is open with the same name and baud rate; in that
        ' case the HandShake argument is not applied to it.
        If mSerialPort Is Nothing Then
            Try
                mSerialPort = New SerialPort(mComPort, mBaudRate, Parity.None, 8, StopBits.One)
                mSerialPort.Handshake = HandShake
            Catch ex As Exception
            End Try
        Else
            If mSerialPort.IsOpen Then
                If mSerialPort.PortName <> ComPort OrElse mSerialPort.BaudRate <> BaudRate Then
                    Try
                        mSerialPort.Close()
                    Catch ex As Exception
                    End Try

                    Try
                        mSerialPort = New SerialPort(mComPort, mBaudRate, Parity.None, 8, StopBits.One)
                        mSerialPort.Handshake = HandShake
                    Catch ex As Exception
                    End Try
                End If
            Else
                Try
                    mSerialPort = New SerialPort(mComPort, mBaudRate, Parity.None, 8, StopBits.One)
                    mSerialPort.Handshake = HandShake
                Catch ex As Exception
                End Try
            End If
        End If

        ' Errors from Open are swallowed, so the port can stay closed, and every later Write then
        ' silently does nothing.
        If Not mSerialPort Is Nothing AndAlso Not mSerialPort.IsOpen Then
            Try
                mSerialPort.ReadTimeout = 200
                mSerialPort.WriteTimeout = 200
                mSerialPort.Open()
            Catch ex As Exception
            End Try
        End If

        If mInitString <> String.Empty Then
            Write(mInitString)
        End If

    End Sub

    Private Shared Sub Write(Value As String)

        If mSerialPort IsNot Nothing AndAlso mSerialPort.IsOpen Then
            Try
                mSerialPort.Write(Value)
            Catch ex As Exception
                Try
                    mSerialPort.Close()
                Catch
                End Try
                ' Clearing the field makes the next Init build a new port.
                mSerialPort = Nothing
            End Try
        End If

    End Sub

    Public Shared Sub Write(Line1 As String, Line2 As String)

        If mDelayedWriteSenterTimer IsNot Nothing Then
            mDelayedWriteSenterTimer.Stop()
        End If

        If mHomeString <> String.Empty Then
            Write(mHomeString)
        End If

        ' With mWidth 20, "Total" is padded to 20 characters and a longer line is cut to 20, so
        ' the second line always starts at character 20 of the 40 sent.
        Write(ToNorwegian(Left(Line1.PadRight(mWidth), mWidth) & Left(Line2.PadRight(mWidth), mWidth)))

    End Sub


    Public Shared Sub WriteSenter(Line1 As String, Line2 As String, delay As Double)

        If mDelayedWriteSenterTimer IsNot Nothing Then
            mDelayedWriteSenterTimer.Stop()
            ' The delay is in milliseconds, and a value of zero or less makes the timer throw. A
            ' new call overwrites any pending lines.
            mDelayedWriteSenterTimer.Interval = delay
        Else
            mDelayedWriteSenterTimer = New Timers.Timer(delay)
            mDelayedWriteSenterTimer.AutoReset = False
        End If

        mDelayedWriteLine1 = Line1
        mDelayedWriteLine2 = Line2

        mDelayedWriteSenterTimer.Start()

    End Sub

    Private Shared Sub mDelayedWriteSenterTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mDelayedWriteSenterTimer.Elapsed
        WriteSenter(mDelayedWriteLine1, mDelayedWriteLine2)
    End Sub

    Public Shared Sub WriteSenter(Line1 As String, Line2 As String)

        If mDelayedWriteSenterTimer IsNot Nothing Then
            mDelayedWriteSenterTimer.Stop()
        End If

        If mHomeString <> String.Empty Then
            Write(mHomeString)
        End If

        ' This holds the line's length after trimming to mWidth.
        Dim SpaceBeforeLine1 As Integer = Left(Line1, mWidth).Length
        ' CInt rounds halves to even. With width 20 and "Hello" (length 5), 7.5 becomes 8 leading
        ' and 7 trailing spaces; with length 7, 6.5 becomes 6 leading and 7 trailing spaces.
        Dim SpaceFrontLine1 As Integer = CInt((mWidth - SpaceBeforeLine1) / 2)
        Dim SpaceBeforeLine2 As Integer = Left(Line2, mWidth).Length
        Dim SpaceFrontLine2 As Integer = CInt((mWidth - SpaceBeforeLine2) / 2)

        Write(ToNorwegian(Space(SpaceFrontLine1) & Left(Line1, mWidth) & Space(mWidth - SpaceFrontLine1 - SpaceBeforeLine1) &
                          Space(SpaceFrontLine2) & Left(Line2, mWidth) & Space(mWidth - SpaceFrontLine2 - SpaceBeforeLine2)))

    End Sub

    Public Shared Sub close()
        If mSerialPort IsNot Nothing AndAlso mSerialPort.IsOpen Then
            Try
                mSerialPort.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Shared Function GetHexString(Value As String)
        GetHexString = String.Empty
        ' Each pair of hex digits becomes one character, so "0A41" gives codes 10 and 65. Empty
        ' input gives an empty string, so nothing is sent. Non-hex text throws a FormatException
        ' that Init does not catch.
        For i = 1 To Value.Length Step 2
            GetHexString = GetHexString & Chr(Convert.ToInt32(Mid(Value, i, 2), 16))
        Next
    End Function

    Private Shared Function ToNorwegian(value As String) As String
        Dim result As String

        ' Each letter is replaced by exactly one character, so the padding that was worked out
        ' before the mapping keeps the same length.
        result = Replace(value, "Æ", "[")
        result = Replace(result, "Ø", "\")
        result = Replace(result, "Å", "]")
        result = Replace(result, "æ", "{")
        result = Replace(result, "ø", "|")
        result = Replace(result, "å", "}")

        Return result
    End Function
End Class
