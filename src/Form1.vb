' Runs a full-screen particle animation as a screensaver, with the first command-line argument
' choosing between configuration mode and running. When running, Form1_Load sizes a borderless
' window across the monitors, seeds emitters and particles, reads thread-count and frame-rate
' settings from the registry and starts two timers. Timer1 moves the camera, rotates emitters,
' then advances, rotates, projects and blends particles into the shared pixels array, which is
' copied into a bitmap shown by a PictureBox and then cleared. Timer2 steps through a 31-slot
' cycle that retunes rotation, camera target, colour scheme, spread and speed. A click, a key
' press or a large mouse move ends the process.
Imports Microsoft.Win32
Imports System.Numerics
Imports System.Runtime.InteropServices

Public Class Form1

    ''' <summary>
    ''' Opened or created under the current user; the "thread" and "fp40" values read in Form1_Load
    ''' come from here.
    ''' </summary>
    Dim regkey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Spin2")
    Dim opti As New ParallelOptions
    ''' <summary>
    ''' Opaque alpha byte; cleared pixels hold exactly this value, which the blend in Move_particles
    ''' treats as black.
    ''' </summary>
    Const AlphaMask As Integer = &HFF000000
    Dim frame_stopwatch As New Diagnostics.Stopwatch()
    ''' <summary>
    ''' Highest particle index; the array below holds max_P + 1 entries. tmaxp is the highest index
    ''' actually processed each frame and is retuned in Timer1_Tick.
    ''' </summary>
    Dim max_P As Integer = 1251000
    Dim tmaxp As Integer = max_P * 0.5

    Dim max_E As Integer = 45
    Dim particle(max_P) As Particles
    Dim emitter(max_E) As Emitters

    Dim Swidth, Sheight As Integer
    Dim rng As New Random
    Dim bmp As Bitmap
    Dim picbox As New PictureBox

    Dim pixels() As Integer
    Dim size_array As Integer
    ''' <summary>
    ''' rotz is the current particle rotation angle in radians, applied every frame; rott is the
    ''' target that Move_cam steps rotz toward by 0.001 per frame.
    ''' </summary>
    Dim rotz As Single = 2 / 180 * Math.PI
    Dim rott As Single = 2 / 180 * Math.PI
    Dim camera, camtarget, screencenter As Vector3
    Dim cycle_slot As Integer = 0
    ''' <summary>
    ''' Half-width of the random per-axis launch speed in Init_P, retuned by Timer2.
    ''' </summary>
    Dim fuzz As Double = 1.6
    Dim last_mouse As Point
    ''' <summary>
    ''' Colour scheme for Init_e: 0 to 12 are fixed schemes and any other value gives random
    ''' colours.
    ''' </summary>
    Dim monocol As Integer = 7
    ''' <summary>
    ''' ager is added to a drawn particle's age each frame, spin is the emitter roll in degrees,
    ''' spinmax is subtracted from spin when 40 fps is on, and zstep is the per-frame emitter Z
    ''' advance.
    ''' </summary>
    Dim ager As Integer = 3
    Dim spin As Integer = 6
    Dim spinmax As Integer
    Dim zstep As Integer = 5

    Structure Particles
        Dim location As Vector3
        Dim speed As Vector3
        Dim age As Integer
        ''' <summary>
        ''' 1 means projected on screen, 2 projected off screen and 3 dead and awaiting respawn; 0
        ''' is the default before Init_P runs.
        ''' </summary>
        Dim status As Integer
        Dim colour As Integer
    End Structure

    Structure Emitters
        Dim location As Vector3
        Dim direction As Vector3
        Dim colour As Integer
    End Structure

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AllowTransparency = False
        Dim args() As String
        Dim config As Boolean = False

        args = System.Environment.GetCommandLineArgs()

        ' Letters are tested in order, so "p" exits at once and "s" overrides "c"; with no
        ' argument the configuration form is shown.
        If args.Length > 1 Then

            If InStr(args(1), "c") > 0 Then config = True
            If InStr(args(1), "p") > 0 Then End
            If InStr(args(1), "s") > 0 Then config = False

        Else
            config = True

        End If

        Array.Clear(args, 0, args.Length)

        If Not config Then
            Setup_screen()
            For a As Integer = 0 To max_E
                Init_e(a)
            Next

            For a As Integer = 0 To max_P
                Init_P(a)
            Next

            ' Threads come from the registry, defaulting to the processor count, and the starting
            ' particle load is 40000 per thread capped at max_P, e.g. 8 threads give 320000.
            opti.MaxDegreeOfParallelism = Environment.ProcessorCount
            Form2.Dispose()
            opti.MaxDegreeOfParallelism = regkey.GetValue("thread", Environment.ProcessorCount)
            tmaxp = 40000 * opti.MaxDegreeOfParallelism
            If tmaxp > max_P Then tmaxp = max_P
            Cursor.Hide()
            ' "fp40" on gives a 25 ms frame and makes Timer2 pick spins one degree lower; off
            ' gives 33 ms.
            If regkey.GetValue("fp40", True) Then
                Timer1.Interval = 25
                spinmax = 1
            Else
                Timer1.Interval = 33
                spinmax = 0
            End If

            Timer2.Interval = 1200

            Timer2.Enabled = True
            Timer2.Start()

            Timer1.Enabled = True
            Timer1.Start()

            ' Stored so the first MouseMove compares against the position at startup instead of
            ' (0, 0).
            last_mouse = MousePosition

        Else

            ' Configuration mode only minimizes this form and shows Form2.
            WindowState = FormWindowState.Minimized
            Form2.Visible = True

        End If

    End Sub

    Private Sub Setup_screen()

        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.Black
        Sheight = 0
        Swidth = 0

        ' If the second screen's left edge equals the first's, the screens are taken as stacked,
        ' so heights are summed and the widest width kept; otherwise widths are summed and the
        ' tallest height kept. Two 1920x1080 screens side by side give 3840x1080.
        If Screen.AllScreens.Count > 1 Then
            For a As Integer = 0 To Screen.AllScreens.Count - 1

                If Screen.AllScreens(1).Bounds.Left = Screen.AllScreens(0).Bounds.Left Then
                    Sheight += Screen.AllScreens(a).Bounds.Height

                    If Screen.AllScreens(a).Bounds.Width > Swidth Then Swidth = Screen.AllScreens(a).Bounds.Width

                Else

                    Swidth += Screen.AllScreens(a).Bounds.Width

                    If Screen.AllScreens(a).Bounds.Height > Sheight Then Sheight = Screen.AllScreens(a).Bounds.Height

                End If

            Next

        Else
            Swidth = Screen.PrimaryScreen.Bounds.Width
            Sheight = Screen.PrimaryScreen.Bounds.Height
        End If

        Width = Swidth
        Height = Sheight

        ' 32bpp keeps one Integer per pixel, so Makebmp can copy pixels straight into the locked
        ' bits.
        bmp = New Bitmap(Swidth, Sheight, Imaging.PixelFormat.Format32bppRgb)

        Left = 0
        Top = 0

        size_array = Swidth * Sheight
        Array.Resize(Of Integer)(pixels, size_array)

        ' The screen centre is the pivot for every rotation. The camera starts a quarter of the
        ' way right of and above it, so 1920x1080 gives (1200, 405, -300).
        screencenter.X = Swidth >> 1
        screencenter.Y = Sheight >> 1
        screencenter.Z = 0
        camera.X = screencenter.X + screencenter.X * 0.25
        camera.Y = screencenter.Y - screencenter.Y * 0.25
        camera.Z = -300

        camtarget.X = 80 + rng.Next(Swidth - 80)
        camtarget.Y = 80 + rng.Next(Me.Height - 80)
        camtarget.Z = rng.Next(-300, -40)

        picbox.Top = 0
        picbox.Width = Swidth
        picbox.Height = Sheight
        picbox.WaitOnLoad = False
        picbox.Parent = Me
        ' The PictureBox covers the form and receives the input, so the exit handlers are attached
        ' to it as well.
        AddHandler picbox.MouseMove, AddressOf Form1_MouseMove
        AddHandler picbox.KeyPress, AddressOf Form1_KeyPress
        AddHandler picbox.MouseClick, AddressOf Form1_MouseClick
        Me.Controls.Add(picbox)

        TopMost = True

    End Sub


    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        frame_stopwatch.Start()

        ' On about half of the ticks one random emitter is re-seeded with a new place, spin and
        ' colour.
        If rng.Next(2) = 1 Then Init_e(rng.Next(max_E + 1))

        Move_cam()

        Rotate_emitters()

        Move_particles()

        frame_stopwatch.Stop()
        Dim milli As Double = frame_stopwatch.Elapsed.TotalMilliseconds

        ' Adaptive load: a frame slower than the interval less 2 ms removes 1500 particles, a
        ' faster one adds 1200 while room remains. At 25 ms the budget is 23 ms, so a 30 ms frame
        ' lowers tmaxp by 1500.
        Dim budget As Integer = Timer1.Interval - 2

        If milli > budget Then tmaxp -= 1500
        If milli < budget AndAlso tmaxp < max_P - 1200 Then tmaxp += 1200

        frame_stopwatch.Reset()

    End Sub

    ''' <summary>
    ''' cycle_slot runs from 0 to 30, which is 31 ticks or about 37 s at 1200 ms. Each Case is a fixed
    ''' slot within that cycle.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick

        Select Case cycle_slot

            ' New target rotation of up to 1 degree per frame at 40 fps or 2 degrees otherwise. A
            ' new camera X or Y target inside the middle 70% of the screen is chosen only once the
            ' camera is within 16 px of the old one on that axis.
            Case 0, 15

                If Timer1.Interval = 25 Then
                    rott = rng.Next(-1000, 1001) * 0.001
                Else
                    rott = rng.Next(-2000, 2001) * 0.001
                End If

                rott = rott / 180 * Math.PI

                If Math.Abs(camtarget.X - camera.X) < 16 Then camtarget.X = rng.Next(Swidth * 0.15, Swidth - Swidth * 0.15)
                If Math.Abs(camtarget.Y - camera.Y) < 16 Then camtarget.Y = rng.Next(Sheight * 0.15, Sheight - Sheight * 0.15)
                If rng.Next(2) = 1 Then camtarget.Z = rng.Next(-700, -69)

            Case 16

                ' Values 13 and 14 fall to the random-colour case in Init_e.
                monocol = rng.Next(15)

            Case 9, 18, 26

                If Timer1.Interval = 25 Then
                    ' Gives a launch spread from 0.20 up to 8.49, or 6.49 at the slower rate.
                    fuzz = rng.Next(20, 850) * 0.01
                Else
                    fuzz = rng.Next(20, 650) * 0.01
                End If
            Case 20
                If rng.Next(2) = 0 Then
                    ' Half the time emitters drift fast in Z (16 to 180 per frame), otherwise
                    ' slowly (1 to 15).
                    zstep = rng.Next(16, 181)
                Else
                    zstep = rng.Next(1, 16)
                End If

                If rng.Next(2) = 1 Then
                    spin = rng.Next(5, 12) - spinmax
                    ager = rng.Next(3, 5)
                End If

        End Select

        ' Wraps after slot 30, giving the 31 slots of the cycle.
        If cycle_slot >= 30 Then cycle_slot = 0 Else cycle_slot += 1

    End Sub


    Private Sub Init_P(indx As Integer)

        ' Only one call in four spawns; the rest mark the slot dead so it is retried next frame,
        ' which spreads respawns over time.
        If rng.Next(4) = 1 Then
            particle(indx).status = 1
            Dim a As Integer = rng.Next(max_E + 1)
            particle(indx).location = emitter(a).location
            ' The Double bounds are rounded to Integer, so fuzz 1.6 becomes Next(-2, 3), giving -2
            ' to 2, plus a fraction in [0, 1); the whole vector is then scaled by a random factor
            ' below 1.
            particle(indx).speed.X = rng.Next(-fuzz, fuzz + 1.0) + rng.NextDouble()
            particle(indx).speed.Y = rng.Next(-fuzz, fuzz + 1.0) + rng.NextDouble()
            particle(indx).speed.Z = rng.Next(-fuzz, fuzz + 1.0) + rng.NextDouble()
            particle(indx).speed *= rng.NextDouble()
            ' A random starting age varies how faded new particles look.
            particle(indx).age = rng.Next(125)
            particle(indx).colour = emitter(a).colour
        Else
            particle(indx).status = 3
        End If

    End Sub



    Private Sub Init_e(indx As Integer)
        Dim a, b, c As Integer

        ' Emitters are scattered over twice the screen extent in X and Y and from -5000 to 800 in
        ' Z.
        emitter(indx).location.X = rng.Next(-Swidth, Swidth + 1)
        emitter(indx).location.Y = rng.Next(-Sheight, Sheight + 1)
        emitter(indx).location.Z = rng.Next(-5000, 801)
        emitter(indx).direction.X = 0
        emitter(indx).direction.Y = 0


        ' The sign flip changes the shared spin field, so it carries over to later emitters. The
        ' emitter's roll per frame is spin in radians, e.g. 6 degrees gives about 0.105.
        If rng.Next(4) = 1 Then spin *= -1
        emitter(indx).direction.Z = spin / 180 * Math.PI


        Select Case monocol
            Case 0
                ' Even indices and odd indices get two different tones within the same scheme.
                If (indx >> 1) << 1 = indx Then
                    a = rng.Next(128, 256)
                    b = rng.Next(a * 0.65)
                    c = rng.Next(8)
                Else
                    c = rng.Next(128, 256)
                    a = 0
                    b = rng.Next(16, 100)
                End If
            Case 1
                a = rng.Next(128, 256)
                b = rng.Next(a)
                c = rng.Next(48)
            Case 2
                a = rng.Next(94, 256)
                If (indx >> 1) << 1 = indx Then
                    b = a * 0.68
                    c = rng.Next(24, 48)
                Else
                    b = a
                    c = a
                End If
            Case 3
                a = rng.Next(4, 56)
                b = rng.Next(70, 230)
                c = rng.Next(4, 56)
            Case 4
                a = rng.Next(132, 256)
                b = a * 0.7
                c = rng.Next(8, 66)
            Case 5
                a = rng.Next(16, 60)
                b = rng.Next(61, 127)
                c = 255
            Case 6
                a = rng.Next(148, 256)
                b = rng.Next(8, 64)
                c = rng.Next(32, a - 15)
            Case 7
                a = rng.Next(18, 129)
                b = rng.Next(128, 193)
                c = rng.Next(192, 256)
            Case 8
                a = rng.Next(128, 255)
                If (indx >> 1) << 1 = indx Then
                    b = a * 0.5
                    c = rng.Next(14, 48)
                Else
                    b = a
                    c = a
                End If
            Case 9
                If (indx >> 1) << 1 = indx Then
                    a = rng.Next(128, 256)
                    b = a >> 1
                    c = rng.Next(24, 148)
                Else
                    a = rng.Next(28, 156)
                    c = rng.Next(128, 256)
                    b = c * 0.85
                End If
            Case 10
                If (indx >> 1) << 1 = indx Then
                    a = rng.Next(188, 256)
                    b = (a >> 2) + 24
                    c = (a >> 2) - 4
                Else
                    a = rng.Next(168, 256)
                    b = rng.Next(8, 26)
                    c = 8
                End If
            Case 11
                If (indx >> 1) << 1 = indx Then
                    b = rng.Next(140, 180)
                    c = b - 16
                    a = 0
                Else
                    b = rng.Next(64, 128)
                    c = b + 96
                    a = 0
                End If
            Case 12
                If (indx >> 1) << 1 = indx Then
                    b = 175
                    c = 135
                    a = 16
                Else
                    b = 128
                    c = 60
                    a = 200
                End If
            Case Else
                a = rng.Next(16, 256)
                b = rng.Next(16, 256)
                c = rng.Next(16, 256)
        End Select

        ' Packs red a, green b and blue c under the alpha byte, e.g. 255, 128, 0 gives &HFFFF8000.
        emitter(indx).colour = AlphaMask + (a << 16) + (b << 8) + c

    End Sub


    Private Sub Rotate_emitters()

        For a As Integer = 0 To max_E

            Dim rot, trot As Quaternion

            With emitter(a)

                ' Moving to centre-relative coordinates makes the quaternion sandwich rot * v *
                ' conjugate(rot) roll the emitter about the Z axis through the screen centre;
                ' zstep then pushes it along Z.
                .location -= screencenter

                rot = Quaternion.CreateFromYawPitchRoll(0.0F, 0.0F, .direction.Z)
                trot = rot * New Quaternion(.location, 0.0F) * Quaternion.Conjugate(rot)
                .location.X = trot.X
                .location.Y = trot.Y
                .location.Z = trot.Z
                .location += screencenter
                .location.Z += zstep

            End With

        Next

    End Sub


    Private Sub Move_particles()

        ' The upper bound is exclusive, so tmaxp + 1 also processes index tmaxp.
        Parallel.For(0, tmaxp + 1, opti,
            Sub(i)
                Dim j As Integer
                Dim fade As Integer

                ' Particles older than 450 are marked dead and are re-initialized after the loop.
                If particle(i).age > 450 Then
                    particle(i).status = 3
                Else
                    particle(i).location += particle(i).speed
                    ' Older particles blend further toward the background. Age runs up to 450, so
                    ' fade stays at 225 or below, out of a full weight of 256.
                    fade = particle(i).age >> 1
                End If

                Dim rot, trot As Quaternion

                Dim vec = particle(i).location

                ' The tiny per-index offset makes each particle turn at a slightly different rate
                ' about the screen centre.
                rot = Quaternion.CreateFromYawPitchRoll(0.0F, 0.0F, rotz + (i * 0.000000007))
                vec -= screencenter
                trot = rot * New Quaternion(vec, 0.0F) * Quaternion.Conjugate(rot)
                vec.X = trot.X
                vec.Y = trot.Y
                vec.Z = trot.Z
                vec += screencenter
                particle(i).location = vec

                If particle(i).status < 3 Then

                    ' Status is reset each frame and set to 2 if the projection falls off screen.
                    particle(i).status = 1
                    ' Perspective projection toward the camera: x' = cx + cz(x - cx)/(cz - z).
                    ' With the camera at (960, 540, -300), a point at x 1060 and z 300 gives 960 +
                    ' (-300 * 100 / -600) = 1010; at z 0 points are unchanged.
                    vec.X = camera.Z * (vec.X - camera.X)
                    vec.X /= (camera.Z - vec.Z)
                    vec.X += camera.X
                    vec.Y = camera.Z * (vec.Y - camera.Y)
                    vec.Y /= (camera.Z - vec.Z)
                    vec.Y += camera.Y

                    ' X keeps a 2 px margin at the right edge.
                    If (vec.X < 0.0F) Or (vec.X + 2 >= Swidth) Then particle(i).status = 2
                    If (vec.Y < 0.0F) Or (vec.Y >= Sheight) Then particle(i).status = 2

                    If particle(i).status = 1 Then

                        ' Row-major index into pixels, guarded below against landing outside the
                        ' array.
                        j = CInt(vec.X) + (Swidth * CInt(vec.Y))

                        If (j >= 0) And (j < size_array) Then

                            Dim C1 As Integer = particle(i).colour And &HFF00FF
                            Dim C2 As Integer = particle(i).colour And &HFF00

                            ' Red and blue are blended in one multiply and green in another,
                            ' moving the particle colour toward the pixel already there by fade/256,
                            ' then re-masked. For example, green 200 over black with fade 128 gives
                            ' 200 - 100 = 100.
                            C1 += (((pixels(j) And &HFF00FF) - C1) * fade) >> 8
                            C2 += (((pixels(j) And &HFF00) - C2) * fade) >> 8


                            pixels(j) = (C1 And &HFF00FF) Or (C2 And &HFF00)

                        End If

                    End If


                    ' Only particles that are not dead age, so faster ager values shorten a
                    ' lifetime of up to 450.
                    particle(i).age += ager


                End If

            End Sub)

        ' The frame is published before the buffer is cleared. Respawning runs on this thread
        ' after the parallel loop because Init_P draws from the shared Random.
        Makebmp()
        Clear_array()

        For i As Integer = 0 To tmaxp
            If particle(i).status = 3 Then Init_P(i)
        Next

    End Sub

    Private Sub Move_cam()

        ' Steps of 0.001 radians per frame ease rotz toward rott.
        If rotz > rott Then rotz -= 0.001
        If rotz < rott Then rotz += 0.001

        ' The camera moves 2 px per frame in X and Y and 0.75 in Z; it may step around the target
        ' rather than equal it, which is why Timer2 tests for closeness within 16 px.
        If camera <> camtarget Then

            If camera.X < camtarget.X Then camera.X += 2
            If camera.X > camtarget.X Then camera.X -= 2
            If camera.Y < camtarget.Y Then camera.Y += 2
            If camera.Y > camtarget.Y Then camera.Y -= 2
            If camera.Z < camtarget.Z Then camera.Z += 0.75
            If camera.Z > camtarget.Z Then camera.Z -= 0.75

        End If


    End Sub

    Private Sub Makebmp()

        Dim rect As New Rectangle(0, 0, Swidth, Sheight)
        ' A 32bpp row is exactly Swidth * 4 bytes, so one contiguous copy of size_array Integers
        ' fills the locked bitmap.
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(rect, Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat)
        Dim ptr As IntPtr = bmpData.Scan0

        Marshal.Copy(pixels, 0, ptr, size_array)

        bmp.UnlockBits(bmpData)
        ' Assigning the image makes the PictureBox show the new frame.
        picbox.Image = bmp

    End Sub

    Private Sub Clear_array()

        Parallel.For(0, pixels.Length,
            Sub(j)
                ' Every pixel is reset to opaque black for the next frame.
                pixels(j) = AlphaMask
            End Sub)

    End Sub

    Private Sub Form1_MouseClick(sender As Object, e As MouseEventArgs) Handles MyBase.MouseClick
        Ender()
    End Sub

    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove

        ' A move of more than 40 px on either axis since the last event ends the program; small
        ' jitter only updates last_mouse.
        If Math.Abs(MousePosition.X - last_mouse.X) > 40 Then Ender()
        If Math.Abs(MousePosition.Y - last_mouse.Y) > 40 Then Ender()

        last_mouse = MousePosition

    End Sub

    Private Sub Ender()

        ' The window is minimized before End stops the process immediately.
        WindowState = FormWindowState.Minimized
        End

    End Sub

    Private Sub Form1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress

        Ender()

    End Sub

End Class
