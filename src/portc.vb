' Defines the abstract serial-port wrapper. getport returns linuxport when extd.mono is set and
' winport otherwise. Subclasses provide opening, reading, writing and streaming. Streaming
' receives data and error callbacks of type iod, which subclasses keep in dodata and doerror.
' ioerror forwards a port error's type to doerror.
Imports System.IO.Ports

Public MustInherit Class portc
    Public byte2read As Integer
    ''' <summary>
    ''' The Integer is passed ByRef, so a callback can change the value the caller sees.
    ''' </summary>
    Public Delegate Sub iod(ByRef i As Integer)
    Protected inMax As Integer = 400000
    Public b() As Byte
    Protected doerror As iod
    Protected dodata As iod


    Public MustOverride Function isopen() As Boolean
    Public MustOverride Sub OpenStream(ByVal _dodata As iod, ByVal _doerr As iod, ByVal baud As Integer, ByVal _b() As Byte)
    Public MustOverride Sub StopStream()
    Public MustOverride Sub Open(ByVal portN As String, ByVal baud As Integer)
    Public MustOverride Sub flush(ByVal bout() As Byte, ByRef boend As Integer)
    Public MustOverride Sub close()
    Public MustOverride Sub clear()
    Public MustOverride Function read(ByVal b() As Byte, ByVal i As Integer, ByVal l As Integer) As Integer
    Public MustOverride Function readbyte() As Integer
    Public MustOverride Sub discardinbuffer()
    Public MustOverride Sub write(ByVal b() As Byte, ByVal i As Integer, ByVal l As Integer)
    Public MustOverride WriteOnly Property dtrenable() As Boolean
    Public MustOverride Property baudrate() As Integer
    Public MustOverride ReadOnly Property bytestoread() As Integer
    Public MustOverride ReadOnly Property portname() As String
    Public MustOverride WriteOnly Property readtimeout() As Integer

    Protected Sub ioerror(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs)
        ' The SerialError value is passed as its integer code. doerror is never assigned in this
        ' class, so a subclass must set it before this handler runs, because invoking Nothing
        ' throws NullReferenceException.
        doerror(e.EventType)
    End Sub

    Public Shared Function getport() As portc
        If extd.mono Then
            Return New linuxport
        End If
        Return New winport
    End Function
End Class
