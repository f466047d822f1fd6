' Wraps a serial COM port through native Coredll calls. Properties hold the line settings and,
' while the handle is valid, push them to the driver through UpdateCommState, which purges both
' queues, rebuilds the DCB with SetBits, sizes the driver queues and sets timeouts. Opening the
' port starts a background thread that loops on blocking ReadFile calls, appends each chunk to
' m_RxBuffer under m_RxBufferLock, drives RTS or XON/XOFF flow control at 75% and 50% of
' MaxInputLen, and raises OnComm and CommError. InputArray and InputString take the accumulated
' bytes and empty the buffer, while Output writes synchronously. The read thread stops once
' m_Handle holds INVALID_HANDLE_VALUE, which Close returns and PortOpen = False stores.
Option Explicit
Option Strict

Imports System.Runtime.InteropServices
Imports System.Threading

Public Class SerialPort
	Implements IDisposable

#Region "Private Variables"
	''' <summary>
	''' Native port handle. INVALID_HANDLE_VALUE (-1) means closed, and the setters, status
	''' properties and read loop all test this value before touching the driver.
	''' </summary>
	Private m_Handle As Integer = INVALID_HANDLE_VALUE
	''' <summary>
	''' Appended to "COM" with a trailing colon to form the device name, so 1 opens "COM1:".
	''' </summary>
	Private m_Port As Integer = 1
	Private m_Parity As Byte = NONE
	Private m_DataBits As Byte = 8
	''' <summary>
	''' Holds a StopbitValue code, not a count: 0 for one bit, 1 for one and a half, 2 for two.
	''' </summary>
	Private m_StopBits As Byte = StopbitValue.STOPBITS_1
	Private m_BaudRate As Integer = RATE_9600
	''' <summary>
	''' Size requested for the driver transmit queue through SetupComm.
	''' </summary>
	Private m_TXBufferSize As Integer = 512
	''' <summary>
	''' Size of each ReadFile request and of the driver receive queue. It also caps m_RxBuffer and
	''' is the base for the 75% and 50% flow-control marks.
	''' </summary>
	Private m_RXBufferSize As Integer = 512
	''' <summary>
	''' Milliseconds placed in ReadTotalTimeoutConstant, so each blocking ReadFile in the read
	''' thread returns after about this long even when nothing arrives.
	''' </summary>
	Private m_Timeout As Integer = 100
	''' <summary>
	''' Bytes received but not yet taken by InputArray or InputString, or Nothing when empty. The
	''' read thread grows it and readers reset it to Nothing, both under m_RxBufferLock.
	''' </summary>
	Private m_RxBuffer() As Byte
	Private m_EnableOnComm As Boolean
	''' <summary>
	''' Remembered line state; Open reasserts RTS and DTR from these after creating the handle.
	''' </summary>
	Private m_RTSEnable As Boolean = True
	Private m_DTREnable As Boolean = True
	Private m_EnableHardwareFlowcontrol As Boolean
	Private m_EnableSoftwareFlowcontrol As Boolean
	''' <summary>
	''' Runs ReadThreadProc. It has no stop signal of its own and ends when it sees m_Handle
	''' invalid.
	''' </summary>
	Private ReadThread As Thread
	Private m_RxBufferLock As New Object

#End Region

#Region "Defined Constants"

	Private Const GENERIC_READ As Integer = &H80000000
	Private Const GENERIC_WRITE As Integer = &H40000000
	Private Const OPEN_EXISTING As Integer = &H3
	Private Const INVALID_HANDLE_VALUE As Integer = -1
	''' <summary>
	''' Combined in UpdateCommState so PurgeComm drops pending transmit and receive data.
	''' </summary>
	Private Const PURGE_TXCLEAR As Integer = &H4
	Private Const PURGE_RXCLEAR As Integer = &H8

	'Parity
	Private Const EVEN As Byte = 2
	''' <summary>
	''' Parity codes in the encoding the DCB Parity byte uses: 0 none, 1 odd, 2 even, 3 mark, 4
	''' space.
	''' </summary>
	Private Const MARK As Byte = 3
	Private Const NONE As Byte = 0
	Private Const ODD As Byte = 1
	Private Const SPACE As Byte = 4

	'baud rates
	Private Const RATE_110 As Integer = 110
	''' <summary>
	''' Only these exact rates pass the BitRate setter; the constructor stores its rate without this
	''' check.
	''' </summary>
	Private Const RATE_300 As Integer = 300
	Private Const RATE_600 As Integer = 600
	Private Const RATE_1200 As Integer = 1200
	Private Const RATE_2400 As Integer = 2400
	Private Const RATE_4800 As Integer = 4800
	Private Const RATE_9600 As Integer = 9600
	Private Const RATE_14400 As Integer = 14400
	Private Const RATE_19200 As Integer = 19200
	Private Const RATE_38400 As Integer = 38400
	Private Const RATE_56000 As Integer = 56000
	Private Const RATE_57600 As Integer = 57600
	Private Const RATE_115200 As Integer = 115200
	Private Const RATE_128000 As Integer = 128000
	Private Const RATE_256000 As Integer = 256000

	'event types
	Private Const EV_RXCHAR As Integer = &H1

	'status bits
	Private Const CTS_ON As Integer = 16 '0x10
	''' <summary>
	''' Masks tested against the word returned by GetCommModemStatus; RLSD_ON backs the CD property.
	''' </summary>
	Private Const DSR_ON As Integer = 32 '0x20
	Private Const RING_ON As Integer = 64 '0x40
	Private Const RLSD_ON As Integer = 128 '0x80

	'control block bits
	Private Const FBINARY As Integer = &H1
	''' <summary>
	''' Flags within the DCB Bits word. FDTRCONTROL and FRTSCONTROL are two-bit fields rather than
	''' single flags.
	''' </summary>
	Private Const FPARITY As Integer = &H2
	Private Const FOUTXCTSFLOW As Integer = &H4
	Private Const FOUTXDSRFLOW As Integer = &H8
	Private Const FDTRCONTROL As Integer = &H30
	Private Const FDSRSENSITIVITY As Integer = &H40
	Private Const FTXCONTINUEONXOFF As Integer = &H80
	Private Const FOUTX As Integer = &H100
	Private Const FINX As Integer = &H200
	Private Const FERRORCHAR As Integer = &H400
	Private Const FNULL As Integer = &H800
	Private Const FRTSCONTROL As Integer = &H3000
	Private Const FABORTONOERROR As Integer = &H4000

#End Region

#Region "Flow Control Characters"

	''' <summary>
	''' XOFF (19) and XON (17) as one-byte arrays, so the read thread can send them through
	''' Output(Byte()).
	''' </summary>
	Private XOFF() As Byte = New Byte() {19}
	Private XON() As Byte = New Byte() {17}

#End Region

#Region "Private Classes"
	''' <summary>
	''' Layout of the native overlapped record. The handle is opened without overlapped flags and
	''' the calls pass Nothing here, so reads and writes block.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> Private Class OVERLAPPED
		Public Internal As Integer
		Public InternalHigh As Integer
		Public Offset As Integer
		Public OffsetHigh As Integer
		Public hEvent As Integer
	End Class

#End Region

#Region "DCB Struct"

	''' <summary>
	''' Managed layout of the native device control block. UpdateCommState fills it with
	''' GetCommState, edits it and applies it with SetCommState.
	''' </summary>
	Private Structure DCB
		Public DCBlength As Integer
		Public BitRate As Integer
		''' <summary>
		''' Packed flag word edited by SetBits with the F* masks.
		''' </summary>
		Public Bits As Integer

		Public wReserved As Short
		Public XonLim As Short
		Public XoffLim As Short
		Public ByteSize As Byte
		Public Parity As Byte
		Public StopBits As Byte
		Public XonChar As Char
		Public XoffChar As Char
		Public ErrorChar As Char
		Public EofChar As Char
		Public EvtChar As Char
		Public wReserved1 As Short
	End Structure

	''' <summary>
	''' Values are the DCB StopBits codes, not bit counts.
	''' </summary>
	Private Enum StopbitValue As Byte
		STOPBITS_1 = 0
		STOPBITS_15 = 1
		STOPBITS_20 = 2
	End Enum


#End Region 'end DCB Sub Declarations

#Region "COMMTIMEOUTS Struct"

	''' <summary>
	''' Timeouts applied by UpdateCommState.
	''' </summary>
	Private Structure COMMTIMEOUTS
		Public ReadIntervalTimeout As Integer
		Public ReadTotalTimeoutMultiplier As Integer
		Public ReadTotalTimeoutConstant As Integer
		Public WriteTotalTimeoutMultiplier As Integer
		Public WriteTotalTimeoutConstant As Integer
	End Structure

#End Region

	''' <summary>
	''' Filled by ClearCommError; the code passes it but never reads its queue counts.
	''' </summary>
	Private Structure COMSTAT
		Dim fBitFields As Integer
		Dim cbInQue As Integer
		Dim cbOutQue As Integer
	End Structure

	''' <summary>
	''' Error bits returned by ClearCommError and tested one by one in ReadThreadProc. RXOVER is
	''' also raised by the read thread itself when m_RxBuffer would exceed MaxInputLen.
	''' </summary>
	Public Enum CommErrorFlags
		RXOVER = &H1		'// Receive Queue overflow.
		OVERRUN = &H2		'// Receive Overrun Error. Can't read from serial port fast enough.
		RXPARITY = &H4		'// Receive Parity Error. Can happen if your devices use different Parity bit settings.
		FRAMING = &H8		'// Receive Framing error. Can happen if your devices use different DataBits or StopBits settings.
		BREAK = &H10		'// Break Detected.
		TXFULL = &H100		'// Transmit Queue is full.
	End Enum

	''' <summary>
	''' Function codes passed to EscapeCommFunction to raise or drop RTS and DTR.
	''' </summary>
	Private Enum ControlLines
		SetRTS = &H3
		ClearRTS = &H4
		SetDTR = &H5
		ClearDTR = &H6
	End Enum

#Region "API declarations"
	''' <summary>
	''' Handles are passed as Integer and these calls return nonzero on success; only the CreateFile
	''' and CloseHandle results are checked.
	''' </summary>
	Private Declare Function GetCommState Lib "Coredll" Alias "GetCommState" (ByVal hCommDev As Integer, ByRef DCB As DCB) As Integer

	Private Declare Function PurgeComm Lib "Coredll" (ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer

	Private Declare Function SetCommState Lib "Coredll" Alias "SetCommState" (ByVal hFile As Integer, ByRef DCB As DCB) As Integer

	Private Declare Function SetCommTimeouts Lib "Coredll" (ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer

	Private Declare Function SetupComm Lib "Coredll" (ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer

	Private Declare Function EscapeCommFunction Lib "Coredll" Alias "EscapeCommFunction" (ByVal nCid As Integer, ByVal nFunc As Integer) As Integer

	Private Declare Function CloseHandle Lib "Coredll" Alias "CloseHandle" (ByVal hObject As Integer) As Integer

	Private Declare Function CreateFile Lib "Coredll" Alias "CreateFile" (<MarshalAs(UnmanagedType.LPWStr)> ByVal FileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal SecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer

	Private Declare Function ReadFile Lib "Coredll" (ByVal hFile As Integer, ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef NumberOfBytesRead As Integer, ByRef Overlapped As SerialPort.OVERLAPPED) As Integer

	Private Declare Function WriteFile Lib "Coredll" (ByVal hFile As Integer, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef NumberOfBytesWritten As Integer, ByRef Overlapped As SerialPort.OVERLAPPED) As Integer

	Private Declare Function GetCommModemStatus Lib "Coredll" Alias "GetCommModemStatus" (ByVal hFile As Integer, ByRef lpModemStat As Integer) As Integer

	Private Declare Function ClearCommError Lib "Coredll" Alias "ClearCommError" (ByVal hFile As Integer, ByRef lpErrors As Integer, ByRef lpStat As COMSTAT) As Integer
#End Region

#Region "Public Events"
	''' <summary>
	''' Both events are raised on the read thread, so handlers run on that background thread.
	''' CommError fires once per set error bit and on local overflow; OnComm fires after each
	''' appended chunk when EnableOnComm is true.
	''' </summary>
	Public Event CommError(ByVal ErrorFlag As CommErrorFlags)
	Public Event OnComm()
#End Region

#Region "Public Properties"
	''' <summary>
	''' Turns RTS/CTS flow control on or off. On an open port it applies at once through
	''' UpdateCommState, which also purges both queues.
	''' </summary>
	Public Property CTSHandshaking() As Boolean
		Get
			Return m_EnableHardwareFlowcontrol
		End Get
		Set(ByVal Value As Boolean)
			m_EnableHardwareFlowcontrol = Value
			If Me.PortOpen Then UpdateCommState()
		End Set
	End Property

	''' <summary>
	''' Read by the read thread on every chunk, so it can be switched while the port is open.
	''' </summary>
	Public Property EnableOnComm() As Boolean
		Get
			Return m_EnableOnComm
		End Get
		Set(ByVal Value As Boolean)
			m_EnableOnComm = Value
		End Set
	End Property

	Public Property BitRate() As Integer
		Get
			Return m_BaudRate
		End Get
		Set(ByVal Value As Integer)
			' A rate outside the list throws and keeps the old rate. A valid rate is applied at
			' once on an open port.
			If Value = RATE_110 Or Value = RATE_300 Or Value = RATE_600 Or _
				Value = RATE_1200 Or Value = RATE_2400 Or Value = RATE_4800 Or Value = RATE_9600 Or Value = RATE_14400 Or Value = RATE_19200 Or Value = RATE_38400 Or Value = RATE_56000 Or Value = RATE_57600 Or Value = RATE_115200 Or Value = RATE_128000 Or Value = RATE_256000 Then

				m_BaudRate = Value
				If m_Handle <> INVALID_HANDLE_VALUE Then Me.UpdateCommState()
			Else
				Throw New Exception("Invalid serial port speed.")
			End If
		End Set
	End Property

	''' <summary>
	''' Exposes the raw native handle, -1 while closed.
	''' </summary>
	Public ReadOnly Property CommID() As Integer
		Get
			Return m_Handle
		End Get
	End Property

	Public Property CommPort() As Integer
		Get
			Return m_Port
		End Get
		Set(ByVal Value As Integer)
			' The port is closed before the new device is tried. For a port that was open,
			' PortOpen = True runs Open, which closes the test handle before creating the final
			' one.
			Dim IsOpen As Boolean
			If m_Handle <> INVALID_HANDLE_VALUE Then IsOpen = True
			m_Port = Value

			If (m_Port < 0) Then Throw New Exception("Invalid port number")

			'close the port if it is open
			If IsOpen Then PortOpen = False

			' Share mode 0 requests exclusive access, so a device already held by another handle
			' fails here.
			m_Handle = CreateFile("COM" & m_Port.ToString + ":", GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)

			If (m_Handle = INVALID_HANDLE_VALUE) Then _
			Throw New Exception("Port already is in use or is not available.")

			' A port that was closed before the change is closed again, so this setter only
			' tests availability. An open one is opened again on the new port with its settings.
			If IsOpen = False Then m_Handle = Me.Close() Else PortOpen = True
		End Set
	End Property

	Public Property DataBits() As Integer
		Get
			Return m_DataBits
		End Get
		Set(ByVal Value As Integer)
			' Only 5 to 8 are accepted; anything else throws before the port is touched.
			Select Case Value
				Case 5
					m_DataBits = CByte(Value)
				Case 6
					m_DataBits = CByte(Value)
				Case 7
					m_DataBits = CByte(Value)
				Case 8
					m_DataBits = CByte(Value)
				Case Else
					Throw New Exception("Invalid number of data bits.")
			End Select
			If m_Handle <> INVALID_HANDLE_VALUE Then UpdateCommState()
		End Set
	End Property

	''' <summary>
	''' The setter does not call UpdateCommState. The read thread picks up a larger size on its next
	''' loop, and the driver queue size follows at the next UpdateCommState.
	''' </summary>
	Public Property MaxInputLen() As Integer
		Get
			Return m_RXBufferSize
		End Get
		Set(ByVal Value As Integer)
			m_RXBufferSize = Value
		End Set
	End Property

	''' <summary>
	''' Stored only; SetupComm receives it the next time UpdateCommState runs.
	''' </summary>
	Public Property MaxOutputLen() As Integer
		Get
			Return m_TXBufferSize
		End Get
		Set(ByVal Value As Integer)
			m_TXBufferSize = Value
		End Set
	End Property

	Public Property Parity() As String
		Get
			Select Case m_Parity
				Case EVEN
					Return "E"
				Case MARK
					Return "M"
				Case NONE
					Return "N"
				Case ODD
					Return "O"
				Case SPACE
					Return "S"
			End Select
		End Get
		Set(ByVal Value As String)
			' Only the first character counts and case is ignored, so "even" becomes "E". An empty
			' string matches no case and throws.
			If Len(Value) > 1 Then Value = Value.Substring(0, 1)
			Value = UCase(Value)
			Select Case Value
				Case "E"
					m_Parity = EVEN
				Case "M"
					m_Parity = MARK
				Case "N"
					m_Parity = NONE
				Case "O"
					m_Parity = ODD
				Case "S"
					m_Parity = SPACE
				Case Else
					Throw New Exception("Invalid parity.")
			End Select
			If m_Handle <> INVALID_HANDLE_VALUE Then UpdateCommState()
		End Set
	End Property

	''' <summary>
	''' The getter reports only whether a handle is held.
	''' </summary>
	Public Property PortOpen() As Boolean
		Get
			If m_Handle = INVALID_HANDLE_VALUE Then
				Return False
			Else
				Return True
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				Me.Open()
			Else 'close the port
				' Close either throws or returns INVALID_HANDLE_VALUE, and storing that value is
				' what ends the read thread's loop. The short sleep yields to that thread before
				' its reference is cleared.
				m_Handle = Me.Close()
				If m_Handle = INVALID_HANDLE_VALUE Then
					Thread.Sleep(10)
					ReadThread = Nothing
				End If
			End If
		End Set
	End Property

	Public Property StopBits() As Single
		Get
			Select Case m_StopBits
				Case StopbitValue.STOPBITS_1
					Return 1
				Case StopbitValue.STOPBITS_15
					Return 1.5F
				Case StopbitValue.STOPBITS_20
					Return 2
			End Select
		End Get
		Set(ByVal Value As Single)
			' Accepts exactly 1, 1.5 or 2 and stores the matching code.
			Select Case Value
				Case 1
					m_StopBits = StopbitValue.STOPBITS_1
				Case 1.5F
					m_StopBits = StopbitValue.STOPBITS_15
				Case 2
					m_StopBits = StopbitValue.STOPBITS_20
				Case Else
					Throw New Exception("Invalid number of stop bits.")
			End Select
			If m_Handle <> INVALID_HANDLE_VALUE Then UpdateCommState()
		End Set
	End Property

	''' <summary>
	''' Also bounds how long the read thread's ReadFile waits, and so how soon that thread notices a
	''' close.
	''' </summary>
	Public Property Timeout() As Integer
		Get
			Return m_Timeout
		End Get
		Set(ByVal Value As Integer)
			m_Timeout = Value
			If m_Handle <> INVALID_HANDLE_VALUE Then UpdateCommState()
		End Set
	End Property

	''' <summary>
	''' Hands over everything received so far and returns Nothing when nothing is waiting. Resetting
	''' m_RxBuffer to Nothing under the lock makes the read thread start a new array with its next
	''' chunk.
	''' </summary>
	Public Function InputArray() As Byte()
		Dim buffer() As Byte

		If m_RxBuffer IsNot Nothing Then
			Monitor.Enter(m_RxBufferLock)
			ReDim buffer(m_RxBuffer.Length - 1)
			m_RxBuffer.CopyTo(buffer, 0)
			m_RxBuffer = Nothing
			Monitor.Exit(m_RxBufferLock)

			Return buffer
		End If
	End Function

	''' <summary>
	''' Same hand-over as InputArray, decoded as ASCII, so bytes above 127 come back as '?'. It
	''' returns Nothing when the buffer is empty.
	''' </summary>
	Public Function InputString() As String
		Dim ascii As New System.Text.ASCIIEncoding
		Dim bytes() As Byte

		If (m_RxBuffer IsNot Nothing) AndAlso (m_RxBuffer.Length > 0) Then

			Monitor.Enter(m_RxBufferLock)

			ReDim bytes(m_RxBuffer.Length - 1)
			m_RxBuffer.CopyTo(bytes, 0)
			m_RxBuffer = Nothing

			Monitor.Exit(m_RxBufferLock)

			Return ascii.GetString(bytes, 0, bytes.Length)
		End If
	End Function

#End Region

#Region "Command Functions"
	Public Sub New()
	End Sub

	''' <summary>
	''' Stores settings without opening the port. Unknown parity letters fall back to none and are
	''' case-sensitive here, unlike the Parity setter. Stop bits other than 1.5 or 2 fall back to
	''' one, and data bits and rate are kept as given.
	''' </summary>
	Public Sub New(ByVal port As Integer, ByVal BitRate As Integer, ByVal parity As String, ByVal databits As Integer, ByVal stopbits As Single)
		m_Port = port
		m_BaudRate = BitRate
		Select Case parity
			Case "E"
				m_Parity = EVEN
			Case "M"
				m_Parity = MARK
			Case "O"
				m_Parity = ODD
			Case "S"
				m_Parity = SPACE
			Case Else
				m_Parity = NONE
		End Select

		Select Case databits
			Case 5
				m_DataBits = CByte(databits)
			Case 6
				m_DataBits = CByte(databits)
			Case 7
				m_DataBits = CByte(databits)
			Case Else
				m_DataBits = CByte(databits)
		End Select

		Select Case stopbits
			Case 1.5F
				m_StopBits = StopbitValue.STOPBITS_15
			Case 2
				m_StopBits = StopbitValue.STOPBITS_20
			Case Else
				m_StopBits = StopbitValue.STOPBITS_1
		End Select
	End Sub

	''' <summary>
	''' Does nothing when closed; otherwise encodes the text as ASCII for the byte overload.
	''' </summary>
	Public Sub Output(ByVal Value As String)
		Dim ascii As New System.Text.ASCIIEncoding

		If m_Handle = INVALID_HANDLE_VALUE Then Exit Sub
		Output(ascii.GetBytes(Value))
	End Sub


	Public Sub Output(ByVal Value() As Byte)
		Dim cBytes As Integer

		cBytes = 0

		If m_Handle = INVALID_HANDLE_VALUE Then Exit Sub

		' Blocks until the bytes are written or the write timeout expires. UpdateCommState sets
		' that timeout to 10 ms per byte plus 100 ms, so 20 bytes allow 300 ms. The written count
		' in cBytes is not examined.
		WriteFile(m_Handle, Value, Value.Length, cBytes, Nothing)
	End Sub

	Public ReadOnly Property InBufferCount() As Integer
		Get
			' Returns 0 when the port is closed or nothing is waiting.
			If PortOpen And Not IsNothing(m_RxBuffer) Then
				Monitor.Enter(m_RxBufferLock)
				Dim count As Integer = m_RxBuffer.Length
				Monitor.Exit(m_RxBufferLock)
				Return count
			Else
				Return 0
			End If
		End Get

	End Property

	''' <summary>
	''' For port numbers below 1 nothing happens and the function returns False. Otherwise it closes
	''' any held handle and opens the device. It then starts the read thread, applies all stored
	''' settings, reasserts DTR and RTS, and clears pending error flags so the read loop's first
	''' poll does not report them.
	''' </summary>
	Private Function Open() As Boolean
		Dim commStat As COMSTAT = Nothing
		Dim dwErrors As Integer

		If m_Port > 0 Then
			'close the port
			If m_Handle > 0 Then PortOpen = False

			'open the comm port
			m_Handle = CreateFile("COM" & m_Port.ToString + ":", GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)

			If m_Handle <> INVALID_HANDLE_VALUE Then 'Success
				' Create the thread to read characters at the port
				ReadThread = New Thread(New ThreadStart(AddressOf Me.ReadThreadProc))
				ReadThread.IsBackground = True
				ReadThread.Start()
				Me.UpdateCommState()
				' Only true states are reasserted; a false DTR or RTS stays as the driver leaves
				' it after opening.
				If m_DTREnable = True Then DTREnable = True
				If m_RTSEnable = True Then RTSEnable = True

				' Clear any spurious errors on the port (these are not reported to the user)
				ClearCommError(m_Handle, dwErrors, commStat)

				Return True
			Else  'Failure
				Return False
			End If
		End If

	End Function

	''' <summary>
	''' Each pass reads one chunk, waiting up to Timeout, appends it and applies flow control, then
	''' polls and reports line errors.
	''' </summary>
	Private Sub ReadThreadProc()
		Dim Buffer() As Byte
		Dim dwRead As Integer
		Dim RTSWasDropped As Boolean
		dwRead = 0
		ReDim Buffer(m_RXBufferSize - 1)
		Dim XoffWasSent As Boolean
		While (m_Handle <> INVALID_HANDLE_VALUE)

			' Grows the scratch array when MaxInputLen was raised. A smaller setting keeps the
			' larger array, and only m_RXBufferSize bytes are requested.
			If (Buffer.Length < m_RXBufferSize) Then
				ReDim Buffer(m_RXBufferSize - 1)
			End If

			ReadFile(m_Handle, Buffer, m_RXBufferSize, dwRead, Nothing)

			If (dwRead > 0) Then
				Dim lenNow As Integer
				Dim lenNew As Integer

				' Data was read - check to see if the port is using flow control
				Monitor.Enter(m_RxBufferLock)

				' lenNew is the size m_RxBuffer would have after appending; the watermarks are
				' judged against it before the append happens.
				lenNow = 0
				If Not IsNothing(m_RxBuffer) Then lenNow = m_RxBuffer.Length
				lenNew = lenNow + dwRead

				If m_EnableHardwareFlowcontrol = True Then
					' RTS is dropped above 75% of MaxInputLen, which is 384 bytes for 512. It is
					' raised again only when a later chunk leaves the total under 50% (256),
					' usually after a reader has emptied the buffer, and only if RTSEnable is
					' true.
					If lenNew > 0.75 * m_RXBufferSize Then
						EscapeCommFunction(m_Handle, ControlLines.ClearRTS)
						RTSWasDropped = True
					ElseIf RTSWasDropped Then
						If m_RTSEnable = True Then
							If lenNew < (0.5 * m_RXBufferSize) Then
								EscapeCommFunction(m_Handle, ControlLines.SetRTS)
								RTSWasDropped = False
							End If
						End If
					End If
				End If

				If m_EnableSoftwareFlowcontrol Then
					' Uses the same marks as hardware flow control: one XOFF when crossing 75% and
					' one XON when a later chunk finds the total under 50%. XoffWasSent stops
					' repeats.
					If lenNew > 0.75 * m_RXBufferSize And XoffWasSent = False Then
						XoffWasSent = True
						' Passed the high water mark - tell host to stop sending data
						Output(XOFF)
					ElseIf XoffWasSent Then
						If lenNew < 0.5 * m_RXBufferSize Then
							' Dropped below the low water mark - tell host to start sending data again
							XoffWasSent = False
							Output(XON)
						End If
					End If
				End If

				If (lenNew > m_RXBufferSize) Then
					' Buffer overflow
					RaiseEvent CommError(CommErrorFlags.RXOVER)

					Dim shift As Integer
					' The oldest bytes are dropped so exactly MaxInputLen bytes remain, newest
					' last. With 512, 500 held and 30 read give lenNew 530 and shift 482. Bytes 18
					' to 499 move to the front, and the 30 new bytes land at 482 to 511.
					shift = m_RXBufferSize - dwRead

					Array.Copy(m_RxBuffer, lenNow - shift, m_RxBuffer, 0, shift)

					ReDim Preserve m_RxBuffer(m_RXBufferSize - 1)

					Array.Copy(Buffer, 0, m_RxBuffer, shift, dwRead)
				Else
					' ReDim Preserve creates the array when it is Nothing, so the first chunk
					' after a reader empties it starts a fresh buffer.
					ReDim Preserve m_RxBuffer(lenNow + dwRead - 1)
					Array.Copy(Buffer, 0, m_RxBuffer, lenNow, dwRead)
				End If

				Monitor.Exit(m_RxBufferLock)

				' Raised after the lock is released, so the handler does not run while holding it.
				If m_EnableOnComm Then
					RaiseEvent OnComm()
				End If
			Else 'Get errors if we cannot read from the port  
				' An empty read means nothing arrived within Timeout. A dropped RTS or a pending
				' XOFF is therefore released here, whatever the buffer level.
				If m_EnableHardwareFlowcontrol AndAlso m_RTSEnable Then
					If RTSWasDropped Then EscapeCommFunction(m_Handle, ControlLines.SetRTS)
				End If

				If m_EnableSoftwareFlowcontrol Then
					If XoffWasSent Then
						' Dropped below the low water mark - tell host to start sending data again
						XoffWasSent = False
						Output(XON)
					End If
				End If
			End If
			Dim dwErrors As Integer
			Dim commStat As COMSTAT
			' Polled after every read. Each set bit raises its own CommError, in the order break,
			' framing, overrun, receive overflow, parity, transmit full.
			ClearCommError(m_Handle, dwErrors, commStat)
			If dwErrors > 0 Then
				If (dwErrors And CommErrorFlags.BREAK) = CommErrorFlags.BREAK Then
					RaiseEvent CommError(CommErrorFlags.BREAK)
				End If
				If (dwErrors And CommErrorFlags.FRAMING) = CommErrorFlags.FRAMING Then
					RaiseEvent CommError(CommErrorFlags.FRAMING)
				End If
				If (dwErrors And CommErrorFlags.OVERRUN) = CommErrorFlags.OVERRUN Then
					RaiseEvent CommError(CommErrorFlags.OVERRUN)
				End If
				If (dwErrors And CommErrorFlags.RXOVER) = CommErrorFlags.RXOVER Then
					RaiseEvent CommError(CommErrorFlags.RXOVER)
				End If
				If (dwErrors And CommErrorFlags.RXPARITY) = CommErrorFlags.RXPARITY Then
					RaiseEvent CommError(CommErrorFlags.RXPARITY)
				End If
				If (dwErrors And CommErrorFlags.TXFULL) = CommErrorFlags.TXFULL Then
					RaiseEvent CommError(CommErrorFlags.TXFULL)
				End If
			End If
			' Give up the timeslice
			Thread.Sleep(0)
		End While
	End Sub

	''' <summary>
	''' Applies every stored setting to the open handle. Purging first discards pending transmit and
	''' receive data whenever a setting changes on an open port. Reading the current DCB keeps the
	''' fields this code does not set at their driver values.
	''' </summary>
	Private Sub UpdateCommState()
		Dim dcbState As DCB
		Dim timeouts As COMMTIMEOUTS
		Dim dwFlags As Integer = PURGE_TXCLEAR Or PURGE_RXCLEAR

		Call PurgeComm(m_Handle, dwFlags)

		GetCommState(m_Handle, dcbState)
		SetBits(dcbState)
		dcbState.StopBits = m_StopBits

		dcbState.ByteSize = m_DataBits
		dcbState.Parity = m_Parity
		' Reads the BitRate property, which returns m_BaudRate.
		dcbState.BitRate = BitRate
		dcbState.XonChar = ChrW(17)
		dcbState.XoffChar = ChrW(19)
		dcbState.XonLim = 100
		' XoffLim is 75% of MaxInputLen, giving 384 for 512. The cap above 20000 keeps CShort in
		' range: 50000 would otherwise give 37500.
		If m_RXBufferSize > 20000 Then
			dcbState.XoffLim = 19900
		Else
			dcbState.XoffLim = CShort(m_RXBufferSize * 0.75)
		End If

		'configure the DCB structure
		SetCommState(m_Handle, dcbState)

		'setup the comm IO buffers
		SetupComm(m_Handle, m_RXBufferSize, m_TXBufferSize)

		'set the port time outs
		timeouts.ReadIntervalTimeout = 0
		' Zero interval and multiplier make each ReadFile wait up to Timeout ms in total, however
		' many bytes it requests.
		timeouts.ReadTotalTimeoutMultiplier = 0
		timeouts.ReadTotalTimeoutConstant = Timeout
		timeouts.WriteTotalTimeoutMultiplier = 10
		timeouts.WriteTotalTimeoutConstant = 100

		SetCommTimeouts(m_Handle, timeouts)
	End Sub
#End Region

#Region "Control Properties Functions"
	''' <summary>
	''' Edits only the parity, RTS/CTS and XON/XOFF fields of Bits, leaving other flags as
	''' GetCommState returned them.
	''' </summary>
	Private Sub SetBits(ByRef DCB As DCB)
		' Sets the bit fields within the DCB structure according to the
		' desired communication settings

		If m_Parity = NONE Then
			DCB.Bits = DCB.Bits And &HFFFD
		Else
			DCB.Bits = DCB.Bits Or FPARITY
		End If

		' When off, &HFFFB clears FOUTXCTSFLOW and &HCFFF empties the FRTSCONTROL field. When on,
		' FOUTXCTSFLOW is set and the field gets the handshake value.
		If Not m_EnableHardwareFlowcontrol Then
			' Disable RTS/CTS flow control
			DCB.Bits = DCB.Bits And &HFFFB
			DCB.Bits = DCB.Bits And &HCFFF

		Else
			' Enable RTS/CTS flow control
			DCB.Bits = DCB.Bits Or FOUTXCTSFLOW
			' Handshake mode (2) in the FRTSCONTROL bits; both bits would select toggle mode.
			DCB.Bits = (DCB.Bits And &HCFFF) Or &H2000
		End If

		' &HFEFF clears FOUTX (&H100) and &HFDFF clears FINX (&H200).
		If Not m_EnableSoftwareFlowcontrol Then
			' Disable XON/XOFF flow control
			DCB.Bits = DCB.Bits And &HFEFF
			DCB.Bits = DCB.Bits And &HFDFF

		Else ' Enable XON/XOFF flow control
			DCB.Bits = DCB.Bits Or FOUTX
			DCB.Bits = DCB.Bits Or FINX
		End If
	End Sub

	''' <summary>
	''' Enables XON/XOFF both in the driver and in the read thread's own XOFF/XON sending, applied
	''' at once on an open port.
	''' </summary>
	Public Property XonXoffHandshaking() As Boolean
		Get
			Return m_EnableSoftwareFlowcontrol
		End Get
		Set(ByVal Value As Boolean)
			m_EnableSoftwareFlowcontrol = Value
			If Me.PortOpen Then UpdateCommState()
		End Set
	End Property

	''' <summary>
	''' Drives the line immediately when open. The read thread raises RTS again after a flow-control
	''' drop only while this is true.
	''' </summary>
	Public Property RTSEnable() As Boolean
		Get
			Return m_RTSEnable
		End Get
		Set(ByVal Value As Boolean)
			m_RTSEnable = Value
			If m_Handle <> INVALID_HANDLE_VALUE Then
				If Value = True Then
					EscapeCommFunction(m_Handle, ControlLines.SetRTS)
				Else
					EscapeCommFunction(m_Handle, ControlLines.ClearRTS)
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Drives DTR immediately when open; otherwise the value waits for Open to apply it.
	''' </summary>
	Public Property DTREnable() As Boolean
		Get
			Return m_DTREnable
		End Get
		Set(ByVal Value As Boolean)
			m_DTREnable = Value
			If m_Handle <> INVALID_HANDLE_VALUE Then
				If Value = True Then
					EscapeCommFunction(m_Handle, ControlLines.SetDTR)
				Else
					EscapeCommFunction(m_Handle, ControlLines.ClearDTR)
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Queries the modem status on each read. A closed port returns False because the getter ends
	''' without a value.
	''' </summary>
	Public ReadOnly Property CTS() As Boolean
		Get
			If m_Handle <> INVALID_HANDLE_VALUE Then
				Dim dwModemStatus As Integer
				GetCommModemStatus(m_Handle, dwModemStatus)
				Return ((dwModemStatus And CTS_ON) <> 0)
			End If
		End Get
	End Property

	Public ReadOnly Property DSR() As Boolean
		Get
			If m_Handle <> INVALID_HANDLE_VALUE Then
				Dim dwModemStatus As Integer
				GetCommModemStatus(m_Handle, dwModemStatus)
				Return ((dwModemStatus And DSR_ON) <> 0)
			End If
		End Get
	End Property

	''' <summary>
	''' Reflects the receive-line-signal-detect bit of the modem status.
	''' </summary>
	Public ReadOnly Property CD() As Boolean
		Get
			If m_Handle <> INVALID_HANDLE_VALUE Then
				Dim dwModemStatus As Integer
				GetCommModemStatus(m_Handle, dwModemStatus)
				Return ((dwModemStatus And RLSD_ON) <> 0)
			End If
		End Get
	End Property

	''' <summary>
	''' Reflects the ring-indicator bit of the modem status.
	''' </summary>
	Public ReadOnly Property RI() As Boolean
		Get
			If m_Handle <> INVALID_HANDLE_VALUE Then
				Dim dwModemStatus As Integer
				GetCommModemStatus(m_Handle, dwModemStatus)
				Return ((dwModemStatus And RING_ON) <> 0)
			End If
		End Get
	End Property
#End Region

	''' <summary>
	''' Clears pending errors, closes the handle and returns INVALID_HANDLE_VALUE for the caller to
	''' store. On a closed port it only returns that value. A failed CloseHandle throws, so the
	''' caller's assignment never happens and m_Handle keeps its value.
	''' </summary>
	Private Function Close() As Integer
		Dim errCode As Integer
		Dim dwErrors As Integer
		Dim commStat As COMSTAT
		If (m_Handle <> INVALID_HANDLE_VALUE) Then
			ClearCommError(m_Handle, dwErrors, commStat)

			errCode = CloseHandle(m_Handle)
			If errCode = 0 Then Throw New Exception("Unable to close serial port.")
		End If
		Return INVALID_HANDLE_VALUE

	End Function

	''' <summary>
	''' Closes an open port through PortOpen so the read thread's loop ends. A second call does
	''' nothing because the handle is then invalid.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose
		GC.SuppressFinalize(Me)
		If m_Handle <> INVALID_HANDLE_VALUE Then PortOpen = False
	End Sub

End Class
