Imports System.IO.Ports

''' <summary>
''' Serial link over System.IO.Ports.SerialPort. While streaming, received bytes are copied into b
''' from index 0 and dodata is called with their count.
''' </summary>
Public Class winport
    Inherits portc
    ''' <summary>
    ''' Each instance owns one SerialPort. Open sets its name and rate before opening it.
    ''' </summary>
    Protected sp As New SerialPort

    Public Overrides Function isopen() As Boolean
        Return sp.IsOpen
    End Function
    Public Overrides Sub OpenStream(ByVal _dodata As iod, ByVal _doerr As iod, ByVal baud As Integer, ByVal _b() As Byte)
        ' The handlers are removed first so that a second OpenStream does not subscribe twice. A
        ' double subscription would deliver each arrival twice.
        StopStream()
        keep(_dodata, _doerr, baud, _b)
        ' SerialPort raises DataReceived on a thread-pool thread, so dodata runs off the UI
        ' thread.
        AddHandler sp.DataReceived, AddressOf received
        AddHandler sp.ErrorReceived, AddressOf ioerror
    End Sub
    Public Overrides Sub StopStream()
        ' This only detaches the handlers; the port stays open until close is called.
        RemoveHandler sp.DataReceived, AddressOf received
        RemoveHandler sp.ErrorReceived, AddressOf ioerror
    End Sub
    ''' <summary>
    ''' Keeps the handlers and the buffer of a stream and sets its rate.
    ''' </summary>
    Protected Sub keep(ByVal _dodata As iod, ByVal _doerr As iod, ByVal baud As Integer, ByVal _b() As Byte)
        dodata = _dodata
        doerror = _doerr
        ' Every delivery overwrites b from index 0, so dodata must use the bytes before the next
        ' event arrives.
        b = _b
        sp.BaudRate = baud
    End Sub
    Private Sub received(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        deliver()
    End Sub
    ''' <summary>
    ''' Reads what has arrived, at most inMax bytes and, when byte2read is set, at most that many.
    ''' </summary>
    Protected Sub deliver()
        ' Example: 300 bytes waiting, inMax 256 and byte2read 100 give n = 100. With nothing
        ' waiting, dodata is not called.
        Dim n As Integer = Math.Min(sp.BytesToRead, inMax)
        If byte2read > 0 Then n = Math.Min(n, byte2read)
        If n = 0 Then Return
        ' Read may return fewer bytes than requested, so dodata gets the count actually read.
        n = sp.Read(b, 0, n)
        dodata(n)
    End Sub
    Public Overrides Sub Open(ByVal portN As String, ByVal baud As Integer)
        sp.PortName = portN
        sp.BaudRate = baud
        sp.Open()
    End Sub
    Public Overrides Sub flush(ByVal bout() As Byte, ByRef boend As Integer)
        write(bout, 0, boend)
        ' boend is cleared through ByRef, so the caller's output buffer starts over at index 0.
        boend = 0
    End Sub
    Public Overrides Sub close()
        ' Close runs only on an open port.
        If sp.IsOpen Then sp.Close()
    End Sub
    Public Overrides Sub clear()
        sp.DiscardInBuffer()
        sp.DiscardOutBuffer()
    End Sub
    Public Overrides Function read(ByVal b() As Byte, ByVal i As Integer, ByVal l As Integer) As Integer
        ' Like ReadByte, this blocks for up to the timeout set through readtimeout and then throws
        ' TimeoutException.
        Return sp.Read(b, i, l)
    End Function
    Public Overrides Function readbyte() As Integer
        Return sp.ReadByte()
    End Function
    Public Overrides Sub discardinbuffer()
        sp.DiscardInBuffer()
    End Sub
    Public Overrides Sub write(ByVal b() As Byte, ByVal i As Integer, ByVal l As Integer)
        sp.Write(b, i, l)
    End Sub
    Public Overrides WriteOnly Property dtrenable() As Boolean
        Set(ByVal value As Boolean)
            sp.DtrEnable = value
        End Set
    End Property
    Public Overrides Property baudrate() As Integer
        Get
            Return sp.BaudRate
        End Get
        Set(ByVal value As Integer)
            sp.BaudRate = value
        End Set
    End Property
    Public Overrides ReadOnly Property bytestoread() As Integer
        Get
            Return sp.BytesToRead
        End Get
    End Property
    Public Overrides ReadOnly Property portname() As String
        Get
            Return sp.PortName
        End Get
    End Property
    Public Overrides WriteOnly Property readtimeout() As Integer
        Set(ByVal value As Integer)
            sp.ReadTimeout = value
        End Set
    End Property
End Class
