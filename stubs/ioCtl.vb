' Stand-in for the USB I/O board's library (USB_IO_Family32.ioCtl), which can't be had here.
' It drives no device: its boards sample simulated inputs, a sine wave on each 10-bit A/D
' channel, a ramp on each 8-bit A/D channel and a count of milliseconds on each digital port.
' openDevice finds one board, or as many as the environment variable USBFSIO_DEVICES says.
Public Class ioCtl

    Public Structure ST_CTL_OSC_FMT
        Public Period As Integer
        Public OscFmt() As Byte
    End Structure

    Public Structure ST_CTL_OSC_INPUT
        Public OscDataLenB As Integer
        Public OscData() As Byte
    End Structure

    Private Class Board
        Public Period As Integer
        Public Fmt() As Byte
        Public PointBytes As Integer  ' 0 until a format is set
        Public Sampled As Long
    End Class

    Public gDeviceCnt As Integer
    Private boards() As Board = {}

    Public Sub openDevice()
        Dim count As String = Environment.GetEnvironmentVariable("USBFSIO_DEVICES")
        gDeviceCnt = If(String.IsNullOrEmpty(count), 1, CInt(count))
        boards = Enumerable.Range(0, gDeviceCnt).Select(Function(n) New Board).ToArray()
    End Sub

    ' Sets the format on board n and returns the bytes of one sample point, or -1 if refused.
    Public Function ctlOscFmtSet(fmt As ST_CTL_OSC_FMT, n As Integer) As Integer
        If n < 0 OrElse n >= boards.Length OrElse fmt.Period < 150 OrElse fmt.Period > 65524 Then Return -1
        Dim entries() As Byte = fmt.OscFmt.TakeWhile(Function(e) e <> 0).ToArray()
        Dim bytes As Integer = 0
        For Each e As Byte In entries
            Select Case e And &HE0
                Case &H80 : bytes += 2
                Case &H40, &H20 : bytes += 1
                Case Else : Return -1
            End Select
        Next
        boards(n) = New Board With {.Period = fmt.Period, .Fmt = entries, .PointBytes = bytes}
        Return bytes
    End Function

    ' Fills one 60-byte packet with the whole points that fit; returns 0, or 1 if it can't.
    Public Function ctlOscInput(ByRef inp As ST_CTL_OSC_INPUT, n As Integer) As Integer
        If n < 0 OrElse n >= boards.Length OrElse boards(n).PointBytes = 0 Then Return 1
        Dim b As Board = boards(n)
        inp.OscData = New Byte(59) {}
        inp.OscDataLenB = 0
        For p As Integer = 1 To 60 \ b.PointBytes
            Dim ms As Double = b.Sampled * b.Period / 750
            For Each e As Byte In b.Fmt
                Dim ch As Integer = e And &H1F
                Select Case e And &HE0
                    Case &H80
                        Dim v As Integer = CInt(512 + 511 * Math.Sin(2 * Math.PI * ms * (ch + 1) / 50))
                        inp.OscData(inp.OscDataLenB) = CByte(v And &HFF)
                        inp.OscDataLenB += 1
                        inp.OscData(inp.OscDataLenB) = CByte(v >> 8)
                    Case &H40
                        inp.OscData(inp.OscDataLenB) = CByte(Fix(ms * 8 * (ch + 1)) Mod 256)
                    Case &H20
                        inp.OscData(inp.OscDataLenB) = CByte((Fix(ms) + ch) Mod 256)
                End Select
                inp.OscDataLenB += 1
            Next
            b.Sampled += 1
        Next
        Return 0
    End Function
End Class
