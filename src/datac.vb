''' <summary>
''' Holds a device's channel list and a large integer buffer, vals, and derives the sizes that index
''' into it. changebuffersize allocates vals. initData then sets the sample rate, the packet-aligned
''' end of the buffer and the scaled packet limit, and resets the write positions, so it has to run
''' after any buffer or packet-size change. Channels are resolved by name through lookup. doAC
''' shifts the offsets of AC-coupled channels by an averaged recent level, and numSamples reports
''' the usable sample count before or after the buffer wraps.
''' </summary>
Public Class datac
    Public tmpV() As String
    Public vals() As Integer

    Public numCh As Integer
    Public ch As New List(Of extch)
    Public maxInts As Integer
    Public maxalignedbidx As Integer
    Public nowintidx As Integer
    Public wrapped As Boolean
    Public intspacket As Integer
    ''' <summary>
    ''' One packet equals 1000 units of nowcidx and cpacketmax, which is why numSamples divides
    ''' nowcidx by this value.
    ''' </summary>
    Public cconv As Long = 1000

    Public cpacketmax As Long

    Public nowcidx As Long

    ''' <summary>
    ''' Eight slots, indices 0 to 7, each filled in the constructor.
    ''' </summary>
    Public array(7) As ExtData.extArray
    Public myd As compilerC

    Public Function tostr() As String
        Dim a As New List(Of String)
        For Each c As extch In ch
            a.Add(c.getint().ToString())
        Next
        Return String.Format("{0} channels:[{1}]", numCh, joind(a.ToArray, " "))
    End Function

    Public Sub New(ByVal _myd As compilerC)
        myd = _myd
        For f As Integer = 0 To 7
            array(f) = New ExtData.extArray(myd)
        Next
        changebuffersize("Auto")
    End Sub

    Public Sub changebuffersize(ByVal ns As String)
        Try
            ' "Auto" or an empty string gives 5,000,000 ints; any other value counts blocks of
            ' 25,000, e.g. "4" gives 100,000. ReDim without Preserve discards the old contents and
            ' creates maxInts+1 slots. An allocation failure is rethrown as vpex tagged "mem".
            If ns = "Auto" Or ns = "" Then
                maxInts = 5000000
            Else
                maxInts = vali(ns) * 25000
            End If
            Tracer("dimming" & CStr(maxInts), 0)
            ReDim vals(maxInts)
        Catch ex As Exception
            Throw New vpex("Couldn't allocate memory for variables", ex, "mem")
        End Try
    End Sub

    Public Sub initData()
        Try
            ' A non-positive packet length becomes 8, so the per-packet cost n below is always
            ' positive.
            If myd.cfg.wirePacketLen <= 0 Then
                myd.cfg.wirePacketLen = 8
            End If

            If myd.actualbaud <> 0 Then
                ' n is the packet length plus 2, plus one for each full 1024. For example, length
                ' 8 gives n = 10, and at 115200 baud samplehz = CInt(115200 / 10.188 / 10) = 1131.
                Dim n As Integer = myd.cfg.wirePacketLen \ 1024
                n += (2 + myd.cfg.wirePacketLen)
                extd.samplehz = CInt(d.actualbaud / 10.188 / n)
                extd.timeSample = 1 / extd.samplehz
            End If

            ' When intspacket is 0, maxalignedbidx keeps its previous value instead of dividing by
            ' zero.
            If d.dat.intspacket > 0 Then
                maxalignedbidx = d.dat.maxInts \ d.dat.intspacket
            End If

            ' cpacketmax must be taken while maxalignedbidx is still a packet count, before the
            ' next line turns it into an int index. For example, 5,000,000 ints at 10 per packet
            ' give cpacketmax 499,999,000 and maxalignedbidx 5,000,000.
            cpacketmax = (maxalignedbidx - 1L) * cconv
            maxalignedbidx *= d.dat.intspacket

            nowcidx = 0
            nowintidx = 0
            wrapped = False

        Catch ex As Exception
            Throw New vpex("Change Packet Size", ex, "cfg")
        End Try
    End Sub

    ''' <summary>
    ''' Scans only the first numCh channels and returns the index of the match, or -1 when there is
    ''' none.
    ''' </summary>
    Public Function lookupInt(ByRef item As String) As Integer
        For i As Integer = 0 To numCh - 1
            If item = ch(i).name Then
                Return i
            End If
        Next
        Return -1
    End Function


    Public Sub send(ByVal s As String, ByVal v As Integer)
        Dim ch = lookup(s, False)
        If ch IsNot Nothing Then
            extd.send(ch.addr, v, True)
        End If
    End Sub

    ''' <summary>
    ''' The first exact name match wins. An unmatched name throws when req is True and returns
    ''' Nothing otherwise, which send and the variable map rely on.
    ''' </summary>
    Public Function lookup(ByVal s As String, Optional ByVal req As Boolean = True) As extch
        For Each c As extch In ch
            If c.name = s Then
                Return c
            End If
        Next
        If req Then
            Throw New Exception("Bad Channel Name: " & s)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Leaves vals and the sizes computed by initData unchanged.
    ''' </summary>
    Public Sub clear()
        numCh = 0
        ch.Clear()
        nowintidx = 0
        nowcidx = 0
        wrapped = False
    End Sub

    ''' <summary>
    ''' For each AC-coupled channel, the int and scaledint cases average 100 readings and subtract
    ''' div of that average from offset. Any exception ends the whole pass silently.
    ''' </summary>
    Public Sub doAC()
        Try
            Dim fac As Double
            Const facint As Integer = 100
            For Each ach As extch In d.dat.ch
                With ach

                    ach.setScale()

                    If .acdcMode = extch.couplinge.ac Then
                        ' Each channel's mean starts from zero.
                        fac = 0
                        Dim ci = nowintidx + ach.boffset
                        Dim sm As Integer = myd.cfg.wirePacketLen
                        ' qsid is a quarter of extd.qslen divided into 100 steps. The frame branch
                        ' reads qsdata at qsid, 2*qsid, up to 100*qsid.
                        Dim qsid As Integer = extd.qslen \ 4 \ facint
                        ' sm is the stride in ints between readings, multiplied by 10 when 100
                        ' strides are shorter than actualbaud. For example, packet length 8 at
                        ' 115200 baud gives a stride of 80.
                        If sm * facint < d.actualbaud Then
                            sm *= 10
                        End If
                        ' If 100 strides back would go below index 0, the start moves forward by
                        ' that span, so the reads fall between the original index and 100 strides
                        ' after it.
                        If ci - facint * sm < 0 Then
                            ci += sm * facint
                        End If

                        Select Case ach.type
                            Case extch.dtypeC.float
                                fac = ach.editValue * facint
                            Case extch.dtypeC.int
                                For i As Integer = 1 To facint
                                    ci -= sm
                                    fac += d.dat.vals(ci)
                                Next
                                ci = nowintidx + ach.boffset
                                ach.offset -= ach.div(fac / facint)
                                fac = 0
                            Case extch.dtypeC.scaledint
                                If ach.isframe Then
                                    For i As Integer = 1 To facint
                                        fac += ach.decode(extd.qsdata(qsid * i))
                                    Next
                                Else
                                    For i As Integer = 1 To facint
                                        ci -= sm
                                        fac += ach.decode(d.dat.vals(ci))
                                    Next
                                End If
                                ach.offset -= ach.div(fac / facint)
                                fac = 0
                            Case extch.dtypeC.nonnum
                                ach.offset -= ach.div(extd.qsdata(qsid))
                        End Select


                    End If
                End With
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' After a wrap the whole aligned buffer counts; before it, only the packets written so far.
    ''' Both cases subtract 2, e.g. nowcidx 50,000 gives 48.
    ''' </summary>
    Public Function numSamples() As Integer
        If wrapped Then
            Return CInt(maxalignedbidx / intspacket - 2)
        Else
            Return CInt(nowcidx / cconv - 2)
        End If
    End Function
End Class
