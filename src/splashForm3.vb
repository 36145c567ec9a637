' Animates a splash window. Each timer tick refreshes a label from Form1.frm3labelstring, shifts
' an RGB color and draws it as a thick border on the window, and grows a bar made of three
' stacked, disabled flat buttons. Load must run first: it creates the named controls and the
' palette that the tick looks up, then starts Timer1.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Public Class splashForm3
    ''' <summary>
    ''' Color channels that bounce, each steered by its flag below. Load replaces these starting
    ''' values.
    ''' </summary>
    Private rr As Integer = 3
    Private gg As Integer = 110
    Private bb As Integer = 220
    Private chkr As Boolean = True
    Private chkg As Boolean = True
    Private chkb As Boolean = True
    ''' <summary>
    ''' Palette used as a queue. Each time btn1 refills, the head becomes btn1's color and moves to
    ''' the end.
    ''' </summary>
    Private clrs As New List(Of Color)
    ''' <summary>
    ''' Set once btn1 passes 100 pixels wide and never cleared. From then on, btn3 grows too.
    ''' </summary>
    Private chkstart As Boolean = False
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            Dim lbl As Label = DirectCast(Me.Controls.Item("lbl"), Label)
            lbl.Text = Form1.frm3labelstring
        Catch ex As Exception
        End Try
        ' A channel turns down above 250 and up below 4. For example, blue goes 250→253→250 and
        ' 4→1→4, so every channel stays within 1..253.
        If rr > 250 Then
            chkr = False
        ElseIf rr < 4 Then
            chkr = True
        End If
        If chkr = True Then
            rr += 1
        Else
            rr -= 1
        End If
        If gg > 250 Then
            chkg = False
        ElseIf gg < 4 Then
            chkg = True
        End If
        If chkg = True Then
            gg += 2
        Else
            gg -= 2
        End If
        If bb > 250 Then
            chkb = False
        ElseIf bb < 4 Then
            chkb = True
        End If
        If chkb = True Then
            bb += 3
        Else
            bb -= 3
        End If
        Dim col As Color = Color.FromArgb(rr, gg, bb)
        ' The border is drawn straight onto the window, not kept, so each tick paints it again.
        Dim graph As Graphics = Graphics.FromHwnd(Me.Handle)
        Dim pen As New Pen(col, 15)
        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)
        Dim rgn As New Region(rect)
        graph.SetClip(rgn, CombineMode.Replace)
        graph.DrawRectangle(pen, rect)
        rgn.Dispose()
        pen.Dispose()
        graph.Dispose()
        Dim btn1 As Button = DirectCast(Me.Controls.Item("btn1"), Button)
        Dim btn2 As Button = DirectCast(Me.Controls.Item("btn2"), Button)
        Dim btn3 As Button = DirectCast(Me.Controls.Item("btn3"), Button)
        ' When btn1 spans btn2's 280 pixels, it restarts at width 1. btn2 keeps btn1's old color,
        ' btn1 takes the next palette color, and BringToFront keeps the growing strip visible.
        If btn1.Width >= btn2.Width Then
            btn1.Width = 1
            btn2.BackColor = btn1.BackColor
            btn1.BackColor = clrs(0)
            clrs.Add(clrs(0))
            clrs.RemoveAt(0)
            btn1.BringToFront()
        End If
        ' When btn3 fills, it restarts and btn2 turns white, so a white strip sweeps after the
        ' colored one.
        If btn3.Width >= btn2.Width Then
            btn3.Width = 1
            btn2.BackColor = Color.White
            btn3.BringToFront()
        End If
        btn1.Width += 1
        ' btn1 starts at width 1, so this first holds after 100 ticks.
        If btn1.Width > 100 Then
            chkstart = True
        End If
        If chkstart Then
            btn3.Width += 1
        End If
    End Sub
    Private Sub Form3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim btn3 As New Button
        btn3.Name = "btn3"
        ' All three buttons share a position and differ only in width and z-order.
        btn3.Location = New Point(22, 24)
        btn3.Width = 0
        btn3.Height = 14
        btn3.Enabled = False
        btn3.ForeColor = Color.White
        btn3.BackColor = Color.White
        btn3.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.Controls.Add(btn3)
        Dim btn1 As New Button
        btn1.Name = "btn1"
        btn1.Location = New Point(22, 24)
        btn1.Width = 1
        btn1.Height = 14
        btn1.Enabled = False
        btn1.BackColor = Color.Aqua
        btn1.ForeColor = Color.White
        btn1.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.Controls.Add(btn1)
        Dim btn2 As New Button
        btn2.Name = "btn2"
        btn2.Location = New Point(22, 24)
        btn2.Width = 280
        btn2.Height = 14
        btn2.Enabled = False
        btn2.ForeColor = Color.White
        btn2.BackColor = Color.White
        btn2.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.Controls.Add(btn2)

        clrs.Add(Color.Yellow)
        clrs.Add(Color.Blue)
        clrs.Add(Color.Crimson)
        clrs.Add(Color.Aqua)
        clrs.Add(Color.Brown)
        clrs.Add(Color.Magenta)
        clrs.Add(Color.Lime)
        clrs.Add(Color.Turquoise)

        Dim lbl As New Label
        lbl.Name = "lbl"
        lbl.Text = "..."
        lbl.AutoSize = False
        lbl.Width = 280
        lbl.Location = New Point(22, 50)
        Me.Controls.Add(lbl)


        Dim Gen As New Random
        ' Next(35, 222) returns 35 through 221, inside the bounce range.
        rr = Gen.Next(35, 222)
        gg = Gen.Next(35, 222)
        bb = Gen.Next(35, 222)
        Timer1.Enabled = True
    End Sub

End Class
