' Drives a fixed-width two-line text display over a serial port, with all state held in shared
' fields. Init must run first: it stores the width and control strings and opens the port, and
' every later write goes through the private Write. The public writers send the home sequence,
' then both lines padded or cut to the width, with Norwegian letters remapped. WriteSenter can
' also be deferred by a one-shot timer, and any immediate write cancels a pending one.
Option Strict Off

Imports System.IO.Ports
Imports System.Threading

Public Class Display
	Private Shared mComPort As String
	Private Shared mBaudRate As Integer
	Private Shared mWidth As Integer
	Private Shared mHomeString As String
	Private Shared mInitString As String
	Private Shared mLine1 As String = String.Empty
	Private Shared mLine2 As String = String.Empty
	Private Shared mSerialPort As SerialPort
	Private Shared WithEvents mDelayedWriteSenterTimer As System.Timers.Timer
	Private Shared mDelayedWriteLine1, mDelayedWriteLine2 As String

	''' <summary>
	''' InitHexString and HomeHexString are hex text, so they are turned into raw characters here;
	''' opening errors are swallowed, so mSerialPort can stay Nothing and later writes do nothing.
	''' </summary>
	Public Shared Sub Init(ComPort As String, BaudRate As Integer, Width As Integer, InitHexString As String, HomeHexString As String, HandShake As Handshake)
		mComPort = ComPort
		mBaudRate = BaudRate
		mWidth = Width
		mHomeString = GetHexString(HomeHexString)
		mInitString = GetHexString(InitHexString)

           If mSerialPort Is Nothing Then
               Try
                   mSerialPort = New SerialPort(mComPort, mBaudRate, Parity.None, 8, StopBits.One)
                   mSerialPort.Handshake = HandShake
               Catch ex As Exception
               End Try
           ElseIf mSerialPort.IsOpen Then
			' An open port is replaced only when the name or baud rate differs; otherwise the
			' existing connection is kept as it is.
			If Not mSerialPort.PortName = ComPort OrElse Not mSerialPort.BaudRate = BaudRate Then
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

		If mSerialPort IsNot Nothing AndAlso Not mSerialPort.IsOpen Then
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

	''' <summary>
	''' If a send fails, the port is closed and dropped, and writes stay no-ops until Init creates a
	''' new one.
	''' </summary>
	Private Shared Sub Write(Value As String)
		If mSerialPort IsNot Nothing Then
			If mSerialPort.IsOpen Then
				Try
					mSerialPort.Write(Value)
				Catch ex As Exception
					Try
						mSerialPort.Close()
					Catch
					End Try
					mSerialPort = Nothing
				End Try
			End If
		End If
	End Sub

	Public Shared Sub Write(Line1 As String, Line2 As String)
		' Stopping the timer keeps a pending delayed write from overwriting this text later.
		If mDelayedWriteSenterTimer IsNot Nothing Then
			mDelayedWriteSenterTimer.Stop()
		End If

		If mHomeString <> String.Empty Then
			Write(mHomeString)
		End If
		Write(ToNorwegian(Left(Line1.PadRight(mWidth), mWidth) & Left(Line2.PadRight(mWidth), mWidth)))

	End Sub

       ''' <summary>
       ''' System.Timers.Timer intervals are in milliseconds; calling again before it fires replaces
       ''' both lines and restarts the wait.
       ''' </summary>
       Public Shared Sub WriteSenter(Line1 As String, Line2 As String, delay As Double)
           If mDelayedWriteSenterTimer IsNot Nothing Then
               mDelayedWriteSenterTimer.Stop()
               mDelayedWriteSenterTimer.Interval = delay
           Else
               mDelayedWriteSenterTimer = New System.Timers.Timer(delay)
               mDelayedWriteSenterTimer.AutoReset = False
           End If
		mDelayedWriteLine1 = Line1
		mDelayedWriteLine2 = Line2
		mDelayedWriteSenterTimer.Start()
	End Sub

	''' <summary>
	''' Runs once because AutoReset is False; this call also stops the timer.
	''' </summary>
	Private Shared Sub mDelayedWriteSenterTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles mDelayedWriteSenterTimer.Elapsed
		WriteSenter(mDelayedWriteLine1, mDelayedWriteLine2)
	End Sub

	Public Shared Sub WriteSenter(Line1 As String, Line2 As String)
		If mDelayedWriteSenterTimer IsNot Nothing Then
			mDelayedWriteSenterTimer.Stop()
		End If

		If mHomeString <> String.Empty Then
			Write(mHomeString)
		End If
		Dim SpaceBefore1 As Integer
		Dim LineLength1 As Integer = Left(Line1, mWidth).Length
		Dim SpacesAfter1 As Integer
		' With Option Strict Off, the Double result is rounded to even: width 20, length 5 gives
		' 7.5 → 8 before and 7 after.
		SpaceBefore1 = (mWidth - LineLength1) / 2
		SpacesAfter1 = (mWidth - SpaceBefore1 - LineLength1)

		Dim SpaceBefore2 As Integer
		Dim LineLength2 As Integer = Left(Line2, mWidth).Length
		Dim SpacesAfter2 As Integer
		SpaceBefore2 = (mWidth - LineLength2) / 2
		SpacesAfter2 = (mWidth - SpaceBefore2 - LineLength2)

		Write(ToNorwegian(Space(SpaceBefore1) & Left(Line1, mWidth) & Space(SpacesAfter1) & Space(SpaceBefore2) & Left(Line2, mWidth) & Space(SpacesAfter2)))
	End Sub

	Public Shared Sub close()
		If mSerialPort IsNot Nothing Then
			If mSerialPort.IsOpen Then
				Try
					mSerialPort.Close()
				Catch
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Reads two hex digits at a time, so "4142" yields "AB"; empty input gives an empty string.
	''' </summary>
	Private Shared Function GetHexString(Value As String)
		Dim RetStr As String = String.Empty

		For x As Integer = 1 To Value.Length Step 2
			RetStr &= Chr(Convert.ToInt32(Mid(Value, x, 2), 16))
		Next

		Return RetStr
	End Function

	''' <summary>
	''' Each Norwegian letter becomes a single byte code, so the text length stays the same.
	''' </summary>
	Private Shared Function ToNorwegian(value As String) As String
		Dim RetStr As String

     RetStr = Replace(
       Replace(
       Replace(
       Replace(
       Replace(
       Replace(value, "Æ", Chr(&H5B)), "Ø", Chr(&H5C)), "Å", Chr(&H5D)), "æ", Chr(&H7B)), "ø", Chr(&H7C)), "å", Chr(&H7D))

		Return RetStr
	End Function


End Class
