' Each test drives SerialPort on the Coredll stand-in (stubs/), the other end of a cable acting as
' the far device. The stand-in's ports are shared by the whole process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SerialPortTests
	' Polls the read thread's work with a generous deadline.
	Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
		' Checks every 10 ms and returns False once ten seconds pass, so a test wrapped in
		' Assert.True fails instead of hanging.
		Dim deadline As Date = Now.AddSeconds(10)
		While Not condition()
			If Now > deadline Then Return False
			Thread.Sleep(10)
		End While
		Return True
	End Function

	<Fact>
	Public Sub SettersRejectWhatTheyCheckAndMapWhatTheyTake()
		Dim port As New SerialPort()
		' Each setter throws on a value it does not support: bit rate 1234, 9 data bits, empty or
		' unknown parity, and 3 stop bits.
		Assert.Throws(Of Exception)(Sub() port.BitRate = 1234)
		Assert.Throws(Of Exception)(Sub() port.DataBits = 9)
		Assert.Throws(Of Exception)(Sub() port.Parity = "")
		Assert.Throws(Of Exception)(Sub() port.Parity = "X")
		Assert.Throws(Of Exception)(Sub() port.StopBits = 3)
		' A full word is accepted here and reads back as the letter "E", and 1.5 stop bits is kept
		' as a Single.
		port.Parity = "even"
		port.StopBits = 1.5F
		Assert.Equal("E", port.Parity)
		Assert.Equal(1.5F, port.StopBits)
	End Sub

	<Fact>
	Public Sub SettingsReachAnOpenPort()
		Dim errors As New ConcurrentQueue(Of SerialPort.CommErrorFlags)
		' The two ports start with different settings, so "same" arrives whole (4 bytes) only if
		' the receiver's changes take effect while it is open.
		Using sender As New SerialPort(3, 19200, "E", 7, 2), receiver As New SerialPort(4, 9600, "N", 8, 1)
			AddHandler receiver.CommError, Sub(flag) errors.Enqueue(flag)
			sender.PortOpen = True
			receiver.PortOpen = True
			receiver.BitRate = 19200
			receiver.Parity = "E"
			receiver.DataBits = 7
			receiver.StopBits = 2
			sender.Output("same")
			Assert.True(WaitFor(Function() receiver.InBufferCount = 4))

			' A bit rate mismatch shows up as FRAMING and odd parity against even as RXPARITY; the
			' final check expects exactly these two events, in this order.
			receiver.BitRate = 9600
			sender.Output("rate")
			Assert.True(WaitFor(Function() errors.Count >= 1))
			receiver.BitRate = 19200
			receiver.Parity = "O"
			sender.Output("parity")
			Assert.True(WaitFor(Function() errors.Count >= 2))
			Assert.Equal({SerialPort.CommErrorFlags.FRAMING, SerialPort.CommErrorFlags.RXPARITY}, errors.ToArray())
		End Using
	End Sub

	<Fact>
	Public Sub CommPortTakesAFreePortAndRefusesOthers()
		Using port As New SerialPort(), holder As New SerialPort(6, 9600, "N", 8, 1)
			' On a closed object this only picks the port number and does not open it.
			port.CommPort = 6
			Assert.False(port.PortOpen)
			holder.PortOpen = True
			Assert.True(holder.PortOpen)
			' Port 6 is now held by another object, and 9 and -1 are refused as well.
			Assert.Throws(Of Exception)(Sub() port.CommPort = 6)
			Assert.Throws(Of Exception)(Sub() port.CommPort = 9)
			Assert.Throws(Of Exception)(Sub() port.CommPort = -1)

			' An open port moves to the new port with its settings and control lines.
			holder.CommPort = 5
			' Port 6 is free again once holder has moved to 5.
			port.CommPort = 6
			port.PortOpen = True
			' Port 5 is the far end of 6, so CTS and DSR being up shows that holder's raised RTS
			' and DTR went with it.
			Assert.True(port.CTS And port.DSR)
		End Using
	End Sub

	<Fact>
	Public Sub PortOpenOpensAndClosesAndDisposeCloses()
		Dim first As New SerialPort(7, 9600, "N", 8, 1)
		Try
			first.PortOpen = True
			Assert.True(first.PortOpen)
			' CommID is positive only while the port is open.
			Assert.True(first.CommID > 0)
			first.PortOpen = False
			Assert.False(first.PortOpen)
			first.PortOpen = True
			first.Dispose()
			Assert.False(first.PortOpen)
		Finally
			' Dispose runs a second time here, so a repeat call must not throw.
			first.Dispose()
		End Try
		' Reopening port 7 shows that Dispose released it; port 0 ignores PortOpen = True without
		' throwing.
		Using second As New SerialPort(7, 9600, "N", 8, 1), none As New SerialPort(0, 9600, "N", 8, 1)
			second.PortOpen = True
			Assert.True(second.PortOpen)
			none.PortOpen = True
			Assert.False(none.PortOpen)
		End Using
	End Sub

	<Fact>
	Public Sub OutputArrivesAtTheOtherEnd()
		Dim raised As Integer
		Using com1 As New SerialPort(1, 9600, "N", 8, 1), com2 As New SerialPort(2, 9600, "N", 8, 1)
			AddHandler com2.OnComm, Sub() Interlocked.Increment(raised)
			com2.PortOpen = True
			' Output on a closed port does not throw, and the bytes never arrive, so only "hello"
			' (5 bytes) reaches com2.
			com1.Output("lost")
			com1.PortOpen = True
			com1.Output("hello")
			Assert.True(WaitFor(Function() com2.InBufferCount = 5))
			Assert.Equal("hello", com2.InputString())
			' OnComm stays silent until EnableOnComm is set.
			Assert.Equal(0, Volatile.Read(raised))

			com2.EnableOnComm = True
			Dim data As Byte() = {0, 65, 128, 200, 255}
			com1.Output(data)
			Assert.True(WaitFor(Function() Volatile.Read(raised) > 0))
			' The bytes 0 and 128-255 come back unchanged, so binary data is not converted as
			' text.
			Assert.Equal(data, com2.InputArray())

			' What was buffered can still be read once the port is closed.
			com1.Output("kept")
			Assert.True(WaitFor(Function() com2.InBufferCount = 4))
			com2.PortOpen = False
			Assert.Equal("kept", com2.InputString())
		End Using
	End Sub

	<Fact>
	Public Sub ControlLinesShowAtTheOtherEndAndHoldTheirValue()
		Using com3 As New SerialPort(3, 9600, "N", 8, 1), com4 As New SerialPort(4, 9600, "N", 8, 1)
			com3.PortOpen = True
			com4.PortOpen = True
			' Both ends raise RTS and DTR on opening, and the far end sees them as CTS, DSR, CD
			' and RI.
			Assert.True(com4.CTS And com4.DSR And com4.CD And com4.RI)
			com3.RTSEnable = False
			com3.DTREnable = False
			Assert.False(com3.RTSEnable Or com3.DTREnable)
			Assert.False(com4.CTS Or com4.DSR Or com4.CD Or com4.RI)

			com3.PortOpen = False
			' A closed port reports all four input lines low.
			Assert.False(com3.CTS Or com3.DSR Or com3.CD Or com3.RI)
			com3.PortOpen = True
			' The False values survive close and reopen; opening does not raise them again.
			Assert.False(com3.RTSEnable Or com3.DTREnable)
			Assert.False(com4.CTS Or com4.DSR)
			com3.RTSEnable = True
			Assert.True(com4.CTS)
			Assert.False(com4.DSR)
			com3.DTREnable = True
			' RTS drives only the far CTS, while DTR drives DSR, CD and RI together.
			Assert.True(com4.DSR And com4.CD And com4.RI)
		End Using
	End Sub

	<Fact>
	Public Sub HardwareFlowControlDropsRtsAndRaisesItAgain()
		Using sender As New SerialPort(5, 9600, "N", 8, 1), receiver As New SerialPort(6, 9600, "N", 8, 1)
			receiver.MaxInputLen = 512
			receiver.Timeout = 1000
			receiver.CTSHandshaking = True
			sender.PortOpen = True
			receiver.PortOpen = True
			Assert.True(sender.CTS)
			' The 400 bytes fit the 512-byte buffer, yet the receiver drops RTS as they arrive.
			' Nothing reads that buffer before CTS comes back.
			sender.Output(New Byte(399) {})
			Assert.True(WaitFor(Function() receiver.InBufferCount = 400))
			Assert.False(sender.CTS)
			Assert.True(WaitFor(Function() sender.CTS))
		End Using
	End Sub

	<Fact>
	Public Sub SoftwareFlowControlSendsXoffThenXon()
		Using sender As New SerialPort(7, 9600, "N", 8, 1), receiver As New SerialPort(8, 9600, "N", 8, 1)
			receiver.MaxInputLen = 512
			receiver.Timeout = 1000
			receiver.XonXoffHandshaking = True
			sender.PortOpen = True
			receiver.PortOpen = True
			sender.Output(New Byte(399) {})
			Assert.True(WaitFor(Function() sender.InBufferCount > 0))
			' 19 is XOFF, sent back as the receiver's buffer fills; 17 (XON) follows only after
			' InputArray empties it.
			Assert.Equal(New Byte() {19}, sender.InputArray())
			Assert.True(WaitFor(Function() receiver.InBufferCount = 400))
			receiver.InputArray()
			Assert.True(WaitFor(Function() sender.InBufferCount > 0))
			Assert.Equal(New Byte() {17}, sender.InputArray())
		End Using
	End Sub

	<Fact>
	Public Sub OverflowKeepsTheNewestBytes()
		Dim errors As New ConcurrentQueue(Of SerialPort.CommErrorFlags)
		Dim data(599) As Byte
		For i As Integer = 0 To 599
			' Values repeat every 251 bytes, so the kept tail shows which bytes were dropped.
			data(i) = CByte(i Mod 251)
		Next
		Using sender As New SerialPort(1, 9600, "N", 8, 1), receiver As New SerialPort(2, 9600, "N", 8, 1)
			receiver.MaxInputLen = 512
			AddHandler receiver.CommError, Sub(flag) errors.Enqueue(flag)
			sender.PortOpen = True
			receiver.PortOpen = True
			sender.Output(data.Take(300).ToArray())
			Assert.True(WaitFor(Function() receiver.InBufferCount = 300))
			sender.Output(data.Skip(300).ToArray())
			Assert.True(WaitFor(Function() errors.Contains(SerialPort.CommErrorFlags.RXOVER)))
			Assert.True(WaitFor(Function() receiver.InBufferCount = 512))
			' 600 bytes reach a 512-byte buffer, so the oldest 600 - 512 = 88 are dropped and
			' RXOVER is raised.
			Assert.Equal(data.Skip(88).ToArray(), receiver.InputArray())
		End Using
	End Sub
End Class
