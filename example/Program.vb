''' <summary>
''' Sends a line of text out of COM1 and reads it back on COM2, then prints the four input control
''' lines of both ports. The text is the joined command-line arguments or a default greeting, and
''' both ports are disposed even if opening or sending throws.
''' </summary>
Module Program
	Sub Main(ByVal args() As String)
		Dim text As String = If(args.Length > 0, String.Join(" ", args), "Hello from COM1")
		Dim com1 As New SerialPort(1, 9600, "N", 8, 1)
		Dim com2 As New SerialPort(2, 9600, "N", 8, 1)
		Try
			com1.PortOpen = True
			com2.PortOpen = True
			com1.Output(text & vbCrLf)

			' The read thread buffers what arrives; wait until the whole line is there.
			Dim deadline As Date = Now.AddSeconds(5)
			' The +2 counts the vbCrLf appended to the text; after five seconds it stops waiting
			' and prints whatever has arrived.
			While com2.InBufferCount < text.Length + 2 AndAlso Now < deadline
				Threading.Thread.Sleep(10)
			End While
			Console.Write("COM2 received: " & com2.InputString())

			For Each port As SerialPort In New SerialPort() {com1, com2}
				Console.WriteLine("COM{0}: CTS={1} DSR={2} CD={3} RI={4}", port.CommPort, port.CTS, port.DSR, port.CD, port.RI)
			Next
		Finally
			com1.Dispose()
			com2.Dispose()
		End Try
	End Sub
End Module
