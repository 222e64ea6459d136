Imports System.Text.RegularExpressions
Imports Xunit

' Windows Forms wants one thread: all the window's tests stay in this one class.
Public Class Form1Tests

    ''' <summary>
    ''' Creates and shows the window under test; each caller disposes it through Using.
    ''' </summary>
    Private Shared Function Shown() As Form1
        Dim form As New Form1
        form.Show()
        Return form
    End Function

    ' Clicks the button and closes any message box that it shows; True if one showed.
    Private Shared Function Click(form As Form1, name As String) As Boolean
        Dim showed As Boolean = False
        ' A modal box runs its own message loop, so Tick can fire while PerformClick is still
        ' blocked; it closes and counts every open form other than the one under test.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If open IsNot form Then
                        showed = True
                        open.Close()
                    End If
                Next
            End Sub
        timer.Start()
        CType(form.Controls(name), Button).PerformClick()
        ' Stopping right after the click means forms that open later in the test are left alone.
        timer.Stop()
        Return showed
    End Function

    <Fact>
    Public Sub Connect_GreysOutTheButton()
        Using form As Form1 = Shown()
            ' With the variable unset, the stub's openDevice finds one board, so connecting raises
            ' no message.
            Assert.False(Click(form, "btnConnect"))
            Assert.False(form.Controls("btnConnect").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Connect_WithNoBoard_AsksForOneAndStaysUsable()
        ' "0" makes openDevice build no boards; the Finally resets the variable so later tests get
        ' the default single board again.
        Environment.SetEnvironmentVariable("USBFSIO_DEVICES", "0")
        Try
            Using form As Form1 = Shown()
                Assert.True(Click(form, "btnConnect"))
                Assert.True(form.Controls("btnConnect").Enabled)
            End Using
        Finally
            Environment.SetEnvironmentVariable("USBFSIO_DEVICES", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Capture_ListsTheCountOfPointsInOrder()
        Using form As Form1 = Shown()
            Assert.False(Click(form, "btnConnect"))
            ' At 2+1+1 bytes a point, 60\4 gives 15 points a packet, so 40 ends ten points into
            ' the third packet.
            form.Controls("txtDataMax").Text = "40"  ' 15 points a packet: the stop falls inside one
            Assert.False(Click(form, "btnGetData"))
            Dim lines() As String = form.Controls("txtData").Text.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(40, lines.Length)
            For i As Integer = 0 To lines.Length - 1
                ' Each line holds an index, a 10-bit value, an 8-bit value and a hex port value.
                Dim m As Match = Regex.Match(lines(i), "^(\d{4}):(\d{4}),(\d{4}),0x[0-9a-f]+$")
                Assert.True(m.Success, lines(i))
                Assert.Equal(i, CInt(m.Groups(1).Value))
                Assert.InRange(CInt(m.Groups(2).Value), 0, 1023)
                Assert.InRange(CInt(m.Groups(3).Value), 0, 255)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Capture_Refused_ShowsMessageAndListsNothing()
        Using form As Form1 = Shown()
            ' With no boards yet, the stub refuses board 0.
            Assert.True(Click(form, "btnGetData"))  ' before Connect
            Assert.False(Click(form, "btnConnect"))
            ' 100 is below the stub's 150 minimum period, so setting the format is refused.
            form.Controls("txtPeriod").Text = "100"
            Assert.True(Click(form, "btnGetData"))
            Assert.Equal("", form.Controls("txtData").Text)
        End Using
    End Sub
End Class
