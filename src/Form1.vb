' Connects to a USB I/O device and, on request, sets a sampling format, then reads sample blocks
' until the requested count is collected. It lists the samples as text and plots the first two
' channels. Both buttons share the one `io` instance, and Connect must run first so the device is
' open before any reads.
Imports USB_IO_Family32.ioCtl

Public Class Form1

    Dim io As New USB_IO_Family32.ioCtl

    Private Sub btnConnect_Click(sender As System.Object, e As System.EventArgs) Handles btnConnect.Click
        io.openDevice()
        ' A device count above zero means opening succeeded, so the button is disabled to prevent
        ' a second open.
        If io.gDeviceCnt > 0 Then
            btnConnect.Enabled = False
        Else
            MsgBox("USB-FSIOを接続してください")
        End If
    End Sub

    Private Sub btnGetData_Click(sender As System.Object, e As System.EventArgs) Handles btnGetData.Click
        Dim oscFmt As ST_CTL_OSC_FMT
        oscFmt.Period = CInt(txtPeriod.Text)
        ReDim oscFmt.OscFmt(3)
        ' Each format byte adds a flag bit (&H80, &H40, &H20) to the number typed in; for example,
        ' channel 3 gives &H83.
        oscFmt.OscFmt(0) = &H80 + CInt(txtFmt1Ch.Text)
        oscFmt.OscFmt(1) = &H40 + CInt(txtFmt2Ch.Text)
        oscFmt.OscFmt(2) = &H20 + CInt(txtFmt3Port.Text)

        ' The returned value is used below as the byte size of one sample record; zero or less
        ' aborts before any reading.
        Dim length As Integer = io.ctlOscFmtSet(oscFmt, 0)
        If length <= 0 Then
            MsgBox("設定失敗")
            Exit Sub
        End If

        Dim ctlOscInput As ST_CTL_OSC_INPUT
        io.ctlOscInput(ctlOscInput, 0)

        Dim g1 As System.Drawing.Graphics = picMon1.CreateGraphics()
        Dim g2 As System.Drawing.Graphics = picMon2.CreateGraphics()

        Dim s As Integer = 0
        ' The VB upper bound is inclusive, so each array holds txtDataMax+1 entries, though only
        ' indexes below txtDataMax are filled.
        Dim data1(CInt(txtDataMax.Text)) As Integer  'AD10Bit
        Dim data2(CInt(txtDataMax.Text)) As Integer  'AD8Bit
        Dim data3(CInt(txtDataMax.Text)) As Integer  'IN

        While True
            If io.ctlOscInput(ctlOscInput, 0) <> 0 Then
                MsgBox("受信失敗")
                g1.Dispose()
                g2.Dispose()
                Exit Sub
            End If
            Dim j As Integer
            ' This loops once per record in the block; for example, 60 bytes with a length of 4
            ' gives j = 0 to 14.
            For j = 0 To CInt(ctlOscInput.OscDataLenB / length - 1)
                Dim i As Integer = 0
                Dim pointIndex As Integer = j * length
                While (i <= 2)
                    ' Any record starting at byte 60 or later is stored as -1 in all three arrays.
                    If pointIndex >= 60 Then
                        data1(s) = -1
                        data2(s) = -1
                        data3(s) = -1
                    Else
                        Select Case i
                            Case 0
                                ' The value is two bytes with the low byte first; for example,
                                ' bytes &H34 and &H02 give 564.
                                data1(s) = ctlOscInput.OscData(pointIndex) + ctlOscInput.OscData(pointIndex + 1) * 256
                            Case 1
                                data2(s) = ctlOscInput.OscData(pointIndex + 2)
                            Case 2
                                data3(s) = ctlOscInput.OscData(pointIndex + 3)
                        End Select
                    End If
                    i += 1
                End While
                s += 1
                If s >= CInt(txtDataMax.Text) Then
                    ' This leaves the outer While True, since For is not a While, and ends
                    ' sampling once the count is reached.
                    Exit While
                End If
            Next
        End While

        Dim disp As String = ""
        Dim i2 As Integer
        For i2 = 0 To CInt(txtDataMax.Text) - 1
            disp = disp & String.Format("{0:0000}:{1:0000},{2:0000},0x{3:x}", i2, data1(i2), data2(i2), data3(i2)) & vbCrLf
        Next
        txtData.Text = disp

        g1.Clear(Color.Black)
        g2.Clear(Color.Black)
        Dim pixelsPerPoint As Integer = 4
        For i2 = 1 To s - 1
            ' Shifting right by 2 scales channel 1 to the same 0–255 height as channel 2; for
            ' example, 1023 becomes 255 and is drawn at y=1. Points are 4 pixels apart.
            g1.DrawLine(Pens.White, (i2 - 1) * pixelsPerPoint, 256 - (data1(i2 - 1) >> 2), i2 * pixelsPerPoint, 256 - (data1(i2) >> 2))
            g2.DrawLine(Pens.White, (i2 - 1) * pixelsPerPoint, 256 - data2(i2 - 1), i2 * pixelsPerPoint, 256 - data2(i2))
            ' Drawing stops once x reaches the picture box width, even if samples remain.
            If i2 * pixelsPerPoint >= picMon1.Width Then
                g1.Dispose()
                g2.Dispose()
                Exit Sub
            End If
        Next
        g1.Dispose()
        g2.Dispose()
    End Sub
End Class
