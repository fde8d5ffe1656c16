' Draws coloured cubes orbiting a shaded, spinning, checkered sphere, in a fullscreen screensaver
' window, a child window inside a preview host, or a maximised demo window. Each timer tick
' advances every cube's orbit angle and tumble and the sphere's spin by the measured elapsed time,
' recomputes view-space positions, and invalidates. OnPaint then draws back to front, slotting the
' sphere in by depth. BuildBallCache computes the sphere's per-pixel geometry once, and DrawBall
' reshades it every frame. The settings object is loaded once and shared with the settings dialog,
' whose callback resizes the cube list.
Imports System.Drawing.Drawing2D

Public Class Form1

    ''' <summary>
    ''' The *Unit fields hold random values in [-1, 1] that settings scale when used. OrbitFraction
    ''' places the orbit between the minimum and maximum radius. X, Y and Z are the view-space
    ''' centre, rewritten by UpdatePositions.
    ''' </summary>
    Private Class OrbitingCube
        Public OrbitFraction As Single
        Public Angle As Single
        Public TiltXUnit As Single
        Public TiltZUnit As Single
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public RotX As Single
        Public RotY As Single
        Public SpinXUnit As Single
        Public SpinYUnit As Single
        Public Colour As Color
    End Class

    ''' <summary>
    ''' The camera sits at the origin looking along +Z. A surface is lit when its normal points up,
    ''' left and back toward the viewer.
    ''' </summary>
    Private Shared ReadOnly LightDir As Single() = Normalise(-0.4F, -0.6F, -0.7F)
    'Normalised half vector between the light and the viewer, for the Blinn-Phong
    'specular highlight.
    Private Shared ReadOnly HalfDir As Single() = Normalise(LightDir(0), LightDir(1), LightDir(2) - 1.0F)
    'View-space depth of the sphere's centre.
    Private Const BallDepth As Single = 1500.0F
    ''' <summary>
    ''' Brightness factor at the far edge of the outermost orbit, fading from full brightness at the
    ''' near edge.
    ''' </summary>
    Private Const FarBrightness As Single = 0.35F
    Private Const Ambient As Single = 0.3F
    'The sphere's checker grid, tiles running round the equator and pole to pole.
    Private Const BallTilesAround As Integer = 16
    Private Const BallTilesPole As Integer = 8
    'How far the dim squares of that grid fall below the bright ones.
    Private Const BallCheckerShade As Single = 0.55F
    'How bright the specular glints are.
    Private Const BallShine As Single = 0.6F

    ''' <summary>
    ''' Faces lists four of these corners, in order round each face. FaceNormals gives each face's
    ''' outward normal, in the same order as Faces.
    ''' </summary>
    Private Shared ReadOnly Corners As Single(,) = {
        {-1, -1, -1}, {1, -1, -1}, {1, 1, -1}, {-1, 1, -1},
        {-1, -1, 1}, {1, -1, 1}, {1, 1, 1}, {-1, 1, 1}}

    Private Shared ReadOnly Faces As Integer(,) = {
        {0, 1, 2, 3}, {4, 5, 6, 7}, {0, 1, 5, 4},
        {3, 2, 6, 7}, {0, 3, 7, 4}, {1, 2, 6, 5}}

    Private Shared ReadOnly FaceNormals As Single(,) = {
        {0, 0, -1}, {0, 0, 1}, {0, -1, 0},
        {0, 1, 0}, {-1, 0, 0}, {1, 0, 0}}

    Private ReadOnly settings As CubeSettings = CubeSettings.Load()
    ''' <summary>
    ''' About 60 ticks a second. Motion uses measured time, so late ticks do not slow the animation.
    ''' </summary>
    Private WithEvents FrameTimer As New Timer With {.Interval = 16}
    Private ReadOnly clock As New Stopwatch()
    Private ReadOnly rng As New Random()
    Private ReadOnly cubes As New List(Of OrbitingCube)()
    Private lastTicks As Long
    Private ballAngle As Single
    'Cached per-pixel geometry of the sphere: it depends only on its size and the
    'orbital tilt, so it is built once and then reshaded each frame.
    Private ballBitmap As Bitmap
    ''' <summary>
    ''' Parallel arrays with one entry per bitmap pixel in row-major order. ballBuffer receives each
    ''' frame's finished premultiplied ARGB values.
    ''' </summary>
    Private ballBuffer As Integer()
    Private ballLon As Single()
    Private ballLatBand As Integer()
    Private ballLight As Single()
    Private ballSpec As Single()
    Private ballCoverage As Single()
    'The inputs to the cache build; when any of them change the bitmap is rebuilt.
    Private ballCacheKey As (Size As Integer, Radius As Single, Tilt As Single)
    Private ReadOnly mode As SaverMode
    Private ReadOnly previewParent As IntPtr

    Public Sub New()
        Me.New(SaverMode.Demo)
    End Sub

    ''' <summary>
    ''' previewParent is used only in Preview mode, as the host window the form embeds into.
    ''' </summary>
    Public Sub New(mode As SaverMode, Optional previewParent As IntPtr = Nothing)
        InitializeComponent()
        Me.mode = mode
        Me.previewParent = previewParent
        FormBorderStyle = FormBorderStyle.None
        BackColor = settings.BackgroundColour
        KeyPreview = True
        DoubleBuffered = True
        ' The whole client area is repainted every tick, so full double buffering with user
        ' painting avoids flicker.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        Select Case mode
            Case SaverMode.Screensaver
                StartPosition = FormStartPosition.Manual
                ' Only the primary screen gets the scene. Program covers the other monitors with
                ' BlankScreenForm.
                Bounds = Screen.PrimaryScreen.Bounds
                TopMost = True
                ShowInTaskbar = False
            Case SaverMode.Preview
                ShowInTaskbar = False
            Case SaverMode.Demo
                WindowState = FormWindowState.Maximized
        End Select
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If mode = SaverMode.Preview Then
            ' Turns the popup window into a child window, then reparents it into the host and
            ' fills the host's client area, with coordinates relative to that parent.
            Dim style As Integer = GetWindowLong(Handle, GWL_STYLE)
            SetWindowLong(Handle, GWL_STYLE, (style Or WS_CHILD) And Not WS_POPUP)
            SetParent(Handle, previewParent)
            Dim parentRect As RECT
            GetClientRect(previewParent, parentRect)
            Bounds = New Rectangle(0, 0,
                    parentRect.Right - parentRect.Left,
                    parentRect.Bottom - parentRect.Top)
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If mode = SaverMode.Screensaver Then Cursor.Hide()
        ' The cubes and their positions must exist before the first paint. lastTicks is read after
        ' the clock starts, so the first tick sees a small dt.
        EnsureCubeCount()
        UpdatePositions()
        clock.Start()
        lastTicks = clock.ElapsedTicks
        FrameTimer.Start()
    End Sub

    Private ReadOnly Property Focal As Single
        Get
            ' A client height of 1080 gives 972.
            Return ClientSize.Height * 0.9F
        End Get
    End Property

    'View-space distance from a cube's centre to its farthest corner.
    Private ReadOnly Property Reach As Single
        Get
            ' A cube size of 100 gives about 86.6, so a spinning cube never reaches past that
            ' distance from its centre.
            Return settings.CubeSize * 0.5F * CSng(Math.Sqrt(3))
        End Get
    End Property

    'Closest approach allowed between a cube's orbit circle and the sphere's centre;
    'the sphere's radius plus enough room that no cube touches it.
    Private ReadOnly Property MinOrbitRadius As Single
        Get
            ' With a sphere radius of 200 and a Reach of 86.6, this is 200 + max(120, 106.6) =
            ' 320.
            Return settings.BallRadius + Math.Max(settings.BallRadius * 0.6F, Reach + 20)
        End Get
    End Property

    Private ReadOnly Property MaxOrbitRadius As Single
        Get
            ' With a radius of 200, orbits span 320 to 800.
            Return MinOrbitRadius + settings.BallRadius * 2.4F
        End Get
    End Property

    ''' <summary>
    ''' Appends new random cubes or trims from the end, so surviving cubes keep their motion. It
    ''' also serves as the settings dialog's apply callback.
    ''' </summary>
    Private Sub EnsureCubeCount()
        While cubes.Count < settings.CubeCount
            cubes.Add(NewCube())
        End While
        If cubes.Count > settings.CubeCount Then
            cubes.RemoveRange(settings.CubeCount, cubes.Count - settings.CubeCount)
        End If
    End Sub

    Private Function NewCube() As OrbitingCube
        Return New OrbitingCube With {
                .OrbitFraction = RandomRange(0.0F, 1.0F),
                .Angle = RandomRange(0.0F, CSng(Math.PI * 2)),
                .TiltXUnit = RandomRange(-1.0F, 1.0F),
                .TiltZUnit = RandomRange(-1.0F, 1.0F),
                .RotX = RandomRange(0.0F, CSng(Math.PI * 2)),
                .RotY = RandomRange(0.0F, CSng(Math.PI * 2)),
                .SpinXUnit = RandomRange(-1.0F, 1.0F),
                .SpinYUnit = RandomRange(-1.0F, 1.0F),
                .Colour = HueToColour(RandomRange(0.0F, 360.0F))}
    End Function

    Private Shared Function HueToColour(hue As Single) As Color
        ' Hue 90 gives sectorPosition 1.5 and scaled = (1 - |1.5 - 1|) * 255, which rounds to 128.
        ' That falls in sector 1, giving (128, 255, 0). Hue 30 gives (255, 128, 0).
        Dim sectorPosition As Single = (hue Mod 360.0F) / 60.0F
        Dim scaled As Integer = CInt((1.0F - Math.Abs(sectorPosition Mod 2 - 1)) * 255)
        Select Case CInt(Math.Floor(sectorPosition))
            Case 0 : Return Color.FromArgb(255, scaled, 0)
            Case 1 : Return Color.FromArgb(scaled, 255, 0)
            Case 2 : Return Color.FromArgb(0, 255, scaled)
            Case 3 : Return Color.FromArgb(0, scaled, 255)
            Case 4 : Return Color.FromArgb(scaled, 0, 255)
            Case Else : Return Color.FromArgb(255, 0, scaled)
        End Select
    End Function

    Private Function RandomRange(min As Single, max As Single) As Single
        ' Uniform in [min, max), since NextDouble is below 1.
        Return min + CSng(rng.NextDouble()) * (max - min)
    End Function

    Private Function OrbitRadius(c As OrbitingCube) As Single
        ' An OrbitFraction of 0.5 with orbits from 320 to 800 gives 560.
        Return MinOrbitRadius + c.OrbitFraction * (MaxOrbitRadius - MinOrbitRadius)
    End Function

    Private Sub FrameTimer_Tick(sender As Object, e As EventArgs) Handles FrameTimer.Tick
        Dim now As Long = clock.ElapsedTicks
        ' Stopwatch ticks divided by ticks per second gives seconds.
        Dim dt As Single = CSng((now - lastTicks) / Stopwatch.Frequency)
        lastTicks = now
        ' Capping the step stops cubes from jumping after a stall, such as while the settings
        ' dialog is open.
        If dt > 0.1F Then dt = 0.1F
        'Kepler's third law: the angular speed falls off with the orbit radius to
        'the power 1.5, relative to the closest orbit.
        Dim innerRadius As Single = MinOrbitRadius
        For Each c In cubes
            ' A cube whose orbit radius is four times the inner one turns at (1/4)^1.5, an eighth
            ' of OrbitSpeed.
            c.Angle += settings.OrbitSpeed * CSng((innerRadius / OrbitRadius(c)) ^ 1.5) * dt
            c.RotX += c.SpinXUnit * settings.CubeTumble * dt
            c.RotY += c.SpinYUnit * settings.CubeTumble * dt
        Next
        ' Mod keeps the sphere's angle below one full turn in magnitude. The cube angles are left
        ' to grow.
        ballAngle = CSng((ballAngle + settings.BallSpinSpeed * dt) Mod (Math.PI * 2))
        UpdatePositions()
        ' A preview whose host window has gone closes itself instead of drawing into nothing.
        If mode = SaverMode.Preview AndAlso Not IsWindow(previewParent) Then
            Close()
        Else
            Invalidate()
        End If
    End Sub

    Private Sub UpdatePositions()
        Dim inclination As Single = CSng(settings.OrbitTiltDeg * Math.PI / 180)
        Dim wobble As Single = CSng(settings.OrbitJitterDeg * Math.PI / 180)
        For Each c In cubes
            Dim radius As Single = OrbitRadius(c)
            ' The cube first moves on a circle in the plane of X and an axial direction, and two
            ' rotations then orient that plane.
            Dim orbitX As Single = radius * CSng(Math.Cos(c.Angle))
            Dim orbitAxial As Single = radius * CSng(Math.Sin(c.Angle))
            'The orbit plane is inclined to the screen; TiltXUnit varies the
            'inclination from cube to cube.
            Dim inclinationX As Single = inclination + c.TiltXUnit * wobble
            ' At 90 degrees of inclination the axial part goes entirely into -Y and the orbit
            ' faces the viewer. At 0 degrees it goes into Z and the orbit is seen edge-on as a
            ' horizontal line.
            Dim orbitY As Single = -orbitAxial * CSng(Math.Sin(inclinationX))
            Dim orbitZ As Single = orbitAxial * CSng(Math.Cos(inclinationX))
            'Swing the orbit plane around the line of sight by a per-cube angle.
            Dim tiltZ As Single = c.TiltZUnit * wobble
            Dim cosT As Single = CSng(Math.Cos(tiltZ))
            Dim sinT As Single = CSng(Math.Sin(tiltZ))
            c.X = orbitX * cosT - orbitY * sinT
            c.Y = orbitX * sinT + orbitY * cosT
            ' Orbits are centred on the sphere, BallDepth in front of the camera.
            c.Z = BallDepth + orbitZ
        Next
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim cx As Single = ClientSize.Width / 2.0F
        Dim cy As Single = ClientSize.Height / 2.0F
        Dim fc As Single = Focal
        'Painter's algorithm: draw the farthest cube first, and the sphere as soon as
        'a cube comes in front of it; cubes in front of the sphere draw over it.
        Dim cubesByDepth As List(Of OrbitingCube) = cubes.OrderByDescending(Function(c) c.Z).ToList()
        Dim ballDrawn As Boolean = False
        For Each c In cubesByDepth
            ' The first cube nearer than the sphere's centre marks where the sphere belongs in the
            ' back-to-front order.
            If Not ballDrawn AndAlso c.Z < BallDepth Then
                DrawBall(g, cx, cy, fc)
                ballDrawn = True
            End If
            DrawCube(g, c, cx, cy, fc)
        Next
        ' When every cube is behind the sphere, the sphere is drawn last.
        If Not ballDrawn Then DrawBall(g, cx, cy, fc)
    End Sub

    Private Sub DrawBall(g As Graphics, cx As Single, cy As Single, focal As Single)
        'The sphere is lit from the same direction as the cubes, under an ambient
        'floor, with a checker pattern that turns with it and a specular highlight.
        Dim r As Single = settings.BallRadius
        ' Perspective silhouette radius of a sphere at distance BallDepth; r
        ' 200 and focal 972 give about 130.8. Requires r < BallDepth.
        Dim projected As Single = r * focal / CSng(Math.Sqrt(BallDepth * BallDepth - r * r))
        ' The 4 pixels of padding leave room for the feathered edge. A projected radius of 130.8
        ' gives ceil(261.6) + 4 = 266.
        Dim size As Integer = CInt(Math.Ceiling(projected * 2.0F)) + 4
        Dim tilt As Single = CSng(settings.OrbitTiltDeg * Math.PI / 180)
        Dim left As Integer = CInt(Math.Floor(cx - size / 2.0F))
        Dim top As Integer = CInt(Math.Floor(cy - size / 2.0F))
        'The per-pixel geometry depends only on the size, radius and tilt, so it is
        'rebuilt only when one of them changes.
        Dim key As (Size As Integer, Radius As Single, Tilt As Single) = (size, projected, tilt)
        If ballBitmap Is Nothing OrElse Not key.Equals(ballCacheKey) Then
            ' The sphere's centre is passed relative to the bitmap, keeping the fractional offset
            ' left over from flooring left and top.
            BuildBallCache(size, projected, tilt, cx - left, cy - top)
            ballCacheKey = key
        End If
        ' A full turn holds BallTilesAround longitude tiles.
        Dim tileLon As Single = CSng(Math.PI * 2 / BallTilesAround)
        Dim c As Color = settings.BallColour
        For i = 0 To ballBuffer.Length - 1
            Dim coverage As Single = ballCoverage(i)
            If coverage <= 0 Then
                ' Zero is fully transparent in premultiplied ARGB, so uncovered pixels leave the
                ' background untouched.
                ballBuffer(i) = 0
                Continue For
            End If
            ' Subtracting ballAngle turns the pattern without touching the cached geometry. With
            ' 16 tiles, tileLon is about 0.393, so a longitude of 1.0 at ballAngle 0.2 gives
            ' floor(0.8 / 0.393) = 2.
            Dim tile As Integer = CInt(Math.Floor((ballLon(i) - ballAngle) / tileLon))
            ' And 1 takes the parity in two's complement, so -1 counts as odd and the alternation
            ' carries on across negative tile numbers.
            Dim tileShade As Single = ballLight(i) * If(((tile + ballLatBand(i)) And 1) = 0, 1.0F, BallCheckerShade)
            Dim shine As Single = ballSpec(i) * 255.0F
            ' The channels are multiplied by coverage because Format32bppPArgb stores colour
            ' already premultiplied by alpha.
            Dim red As Integer = CInt(Math.Min(255.0F, c.R * tileShade + shine) * coverage)
            Dim green As Integer = CInt(Math.Min(255.0F, c.G * tileShade + shine) * coverage)
            Dim blue As Integer = CInt(Math.Min(255.0F, c.B * tileShade + shine) * coverage)
            ballBuffer(i) = (CInt(coverage * 255.0F) << 24) Or (red << 16) Or (green << 8) Or blue
        Next
        Dim data As Imaging.BitmapData = ballBitmap.LockBits(
            New Rectangle(0, 0, size, size), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppPArgb)
        ' At 32 bits per pixel, each row is exactly size * 4 bytes, so the whole buffer copies in
        ' one call.
        Runtime.InteropServices.Marshal.Copy(ballBuffer, 0, data.Scan0, ballBuffer.Length)
        ballBitmap.UnlockBits(data)
        g.DrawImage(ballBitmap, left, top, size, size)
    End Sub

    Private Sub BuildBallCache(size As Integer, r As Single, tilt As Single,
                               centreX As Single, centreY As Single)
        'Tilts the sphere's axis by the orbit tilt, so the checker grid lines up
        'with the orbit plane.
        ballBitmap?.Dispose()
        ballBitmap = New Bitmap(size, size, Imaging.PixelFormat.Format32bppPArgb)
        Dim pixels As Integer = size * size
        ReDim ballBuffer(pixels - 1)
        ReDim ballLon(pixels - 1)
        ReDim ballLatBand(pixels - 1)
        ReDim ballLight(pixels - 1)
        ReDim ballSpec(pixels - 1)
        ReDim ballCoverage(pixels - 1)
        Dim cosTilt As Single = CSng(Math.Cos(tilt))
        Dim sinTilt As Single = CSng(Math.Sin(tilt))
        'Each tile is a fixed span of latitude.
        Dim tileLat As Double = Math.PI / BallTilesPole
        For py = 0 To size - 1
            For px = 0 To size - 1
                Dim i As Integer = py * size + px
                ' Pixel centres are converted to coordinates in units of the sphere's radius, so
                ' the silhouette is dist = 1.
                Dim nx As Single = (px + 0.5F - centreX) / r
                Dim ny As Single = (py + 0.5F - centreY) / r
                Dim dist As Single = CSng(Math.Sqrt(nx * nx + ny * ny))
                'Feather the silhouette over about a pixel so the edge is antialiased.
                Dim coverage As Single = Math.Max(0.0F, Math.Min(1.0F, (1.0F - dist) * r + 0.5F))
                ballCoverage(i) = coverage
                If coverage <= 0 Then Continue For
                ' Feathered edge pixels just outside the circle are pulled onto it, so they still
                ' get a valid surface normal.
                If dist > 1.0F Then
                    nx /= dist
                    ny /= dist
                End If
                ' The visible hemisphere faces the camera, so nz is negative.
                Dim nz As Single = -CSng(Math.Sqrt(Math.Max(0.0F, 1.0F - nx * nx - ny * ny)))
                Dim lambert As Single = Math.Max(0.0F, nx * LightDir(0) + ny * LightDir(1) + nz * LightDir(2))
                ' The side facing away from the light still gets 0.3 of full brightness.
                ballLight(i) = Ambient + (1.0F - Ambient) * lambert
                'A tight specular lobe: the half-vector term to the 32nd power.
                Dim spec As Single = Math.Max(0.0F, nx * HalfDir(0) + ny * HalfDir(1) + nz * HalfDir(2))
                Dim spec2 As Single = spec * spec
                Dim spec4 As Single = spec2 * spec2
                Dim spec8 As Single = spec4 * spec4
                Dim spec16 As Single = spec8 * spec8
                ' Squaring five times raises spec to the 32nd power.
                ballSpec(i) = spec16 * spec16 * BallShine
                'The point in the tilted frame gives the latitude band and longitude
                'the checker keys on.
                Dim wx As Single = ny * cosTilt + nz * sinTilt
                Dim wy As Single = -ny * sinTilt + nz * cosTilt
                ballLon(i) = CSng(Math.Atan2(wy, nx))
                ' The clamp keeps rounding from pushing Asin's argument outside [-1, 1].
                Dim latitude As Double = Math.Asin(Math.Max(-1.0F, Math.Min(1.0F, wx)))
                ' With 8 bands of π/8 each, latitudes from -π/2 to π/2 give bands 0 to 7, and 8
                ' only exactly at the pole.
                ballLatBand(i) = CInt(Math.Floor((latitude + Math.PI / 2) / tileLat))
            Next
        Next
    End Sub

    Private Sub DrawCube(g As Graphics, c As OrbitingCube, cx As Single, cy As Single, focal As Single)
        Dim points(7) As PointF
        Dim face(3) As PointF
        Dim half As Single = settings.CubeSize / 2.0F
        Dim sx As Single = CSng(Math.Sin(c.RotX))
        Dim cxr As Single = CSng(Math.Cos(c.RotX))
        Dim sy As Single = CSng(Math.Sin(c.RotY))
        Dim cyr As Single = CSng(Math.Cos(c.RotY))
        For i As Integer = 0 To 7
            ' Corners spin about the cube's own X then Y axes before being placed at its centre
            ' and divided by depth for perspective.
            Dim r = Rotate(Corners(i, 0) * half, Corners(i, 1) * half, Corners(i, 2) * half, sx, cxr, sy, cyr)
            Dim depth As Single = c.Z + r.Z
            points(i) = New PointF(cx + (c.X + r.X) * focal / depth,
                                   cy + (c.Y + r.Y) * focal / depth)
        Next

        ' These are the depth limits of the outermost orbit, the range over which brightness
        ' fades.
        Dim nearDepth As Single = BallDepth - MaxOrbitRadius
        Dim farDepth As Single = BallDepth + MaxOrbitRadius
        ' A cube level with the sphere's centre sits halfway, giving 1 - 0.65 * 0.5 = 0.675. The
        ' far limit gives 0.35.
        Dim depthBrightness As Single = 1 - (1.0F - FarBrightness) * (c.Z - nearDepth) / (farDepth - nearDepth)
        depthBrightness = Math.Max(0.0F, Math.Min(1.0F, depthBrightness))
        For fi As Integer = 0 To 5
            Dim n = Rotate(FaceNormals(fi, 0), FaceNormals(fi, 1), FaceNormals(fi, 2), sx, cxr, sy, cyr)
            Dim fcx As Single = c.X + n.X * half
            Dim fcy As Single = c.Y + n.Y * half
            Dim fcz As Single = c.Z + n.Z * half
            ' A face is visible when its outward normal points against the line from the camera at
            ' the origin to the face's centre. Back faces are skipped, so the remaining faces need
            ' no sorting among themselves.
            Dim facing As Single = n.X * fcx + n.Y * fcy + n.Z * fcz
            If facing >= 0 Then Continue For
            Dim lambert As Single = Math.Max(0.0F, n.X * LightDir(0) + n.Y * LightDir(1) + n.Z * LightDir(2))
            ' Both factors are at most 1, so Darken's channels stay within 0 to 255.
            Dim brightness As Single = (Ambient + (1.0F - Ambient) * lambert) * depthBrightness
            For i As Integer = 0 To 3
                face(i) = points(Faces(fi, i))
            Next
            ' A fresh brush and pen are created and disposed for each face. The black outline
            ' marks the cube's edges.
            Using brush As New SolidBrush(Darken(c.Colour, brightness))
                g.FillPolygon(brush, face)
            End Using
            Using pen As New Pen(Color.Black, 1)
                g.DrawPolygon(pen, face)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Rotates about X by the angle whose sine and cosine are sx and cxr, then about Y by sy and
    ''' cyr.
    ''' </summary>
    Private Shared Function Rotate(x As Single, y As Single, z As Single, sx As Single, cxr As Single, sy As Single, cyr As Single) As (X As Single, Y As Single, Z As Single)
        Dim y1 As Single = y * cxr - z * sx
        Dim z1 As Single = y * sx + z * cxr
        Dim x2 As Single = x * cyr + z1 * sy
        Dim z2 As Single = -x * sy + z1 * cyr
        Return (x2, y1, z2)
    End Function

    Private Shared Function Darken(col As Color, factor As Single) As Color
        Return Color.FromArgb(CInt(col.R * factor), CInt(col.G * factor), CInt(col.B * factor))
    End Function

    Private Shared Function Normalise(x As Single, y As Single, z As Single) As Single()
        Dim len As Single = CSng(Math.Sqrt(x * x + y * y + z * z))
        Return {x / len, y / len, z / len}
    End Function

    ''' <summary>
    ''' KeyPreview lets the form see keys first. F1 opens settings, Escape closes, and in
    ''' screensaver mode any other key also closes.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If mode = SaverMode.Preview Then Return
        If e.KeyCode = Keys.F1 Then
            ShowSettings()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            Close()
        ElseIf mode = SaverMode.Screensaver Then
            Close()
        End If
    End Sub

    Private Sub ShowSettings()
        ' Suspending stops this form and the blank screens from exiting on the dialog's input.
        ' Finally restores the cursor, and clears the mouse baseline so the next move sets a new
        ' starting point.
        SaverInput.Suspended = True
        If mode = SaverMode.Screensaver Then Cursor.Show()
        Try
            ' EnsureCubeCount is passed in so a changed cube count takes effect while the saver
            ' runs.
            Using form As New SettingsForm(settings, AddressOf EnsureCubeCount, Me)
                form.ShowDialog(Me)
            End Using
        Finally
            If mode = SaverMode.Screensaver Then Cursor.Hide()
            SaverInput.ResetMouse()
            SaverInput.Suspended = False
        End Try
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If mode <> SaverMode.Screensaver Then Return
        ' Only screensaver mode exits on mouse movement, and only beyond the threshold SaverInput
        ' keeps.
        If SaverInput.MovedFarEnough(PointToScreen(e.Location)) Then Close()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If mode <> SaverMode.Screensaver Then Return
        If Not SaverInput.Suspended Then Close()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopping the timer first keeps a late tick from running after the form has closed.
        FrameTimer.Stop()
        ballBitmap?.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class
