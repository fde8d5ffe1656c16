' Builds a fixed settings dialog that edits a shared CubeSettings object live. Each slider or
' colour swatch writes straight into that object and then calls the applyChanges callback, so the
' running display updates while the dialog is open. A clone taken at construction lets any close
' other than OK put the starting values back, while OK saves them. Every editor registers a
' refresh action, so Defaults can load fresh values and then bring each control back in step. The
' background and status bar colours are also pushed directly onto the main form and the status
' strip, since applyChanges is not relied on for those.
Imports System
Imports System.Windows.Forms
Imports System.Drawing

Public Class SettingsForm
    Inherits Form

    ''' <summary>
    ''' The caller's live settings object; editors write into it directly rather than into a copy.
    ''' </summary>
    Private ReadOnly settings As CubeSettings
    ''' <summary>
    ''' Snapshot of the values the dialog opened with, used by OnFormClosed to roll back.
    ''' </summary>
    Private ReadOnly original As CubeSettings
    Private ReadOnly applyChanges As Action
    ''' <summary>
    ''' Three columns: caption, editor, and an optional readout; AddRow appends one row per editor.
    ''' </summary>
    Private ReadOnly rows As New TableLayoutPanel With {.ColumnCount = 3, .AutoSize = True, .Dock = DockStyle.Fill}
    ''' <summary>
    ''' One action per editor that re-reads its value from settings into the control;
    ''' ResetToDefaults runs them all.
    ''' </summary>
    Private ReadOnly refreshers As New List(Of Action)
    Private ReadOnly msStatusBarName As String = "StatusBar"
    ''' <summary>
    ''' Form whose BackColor follows the background colour; it may be Nothing, so each use checks it
    ''' first.
    ''' </summary>
    Dim moMainForm As Form = Nothing
    ''' <summary>
    ''' Also used by AddColourPicker to recognise the background picker, so the caption and that
    ''' check must stay the same string.
    ''' </summary>
    Private ReadOnly msBackgoundColourCaption As String = "Backgound Colour"

    Public Sub New(ByVal settings As CubeSettings, ByVal applyChanges As Action, ByVal poInMainForm As Form)
        Me.settings = settings
        moMainForm = poInMainForm
        ' Cloned before any editor is built, so the snapshot holds the untouched values.
        original = settings.Clone()
        Me.applyChanges = applyChanges
        Me.Text = "Cubes & Sphere ( v1.02.02 ) ~ Settings."
        Me.Font = SystemFonts.MessageBoxFont
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.Padding = New Padding(0, 10, 0, 0)
        ' Scale 1 gives whole-number steps; scale 100 gives hundredths, so Ring Speed 0 to 3
        ' becomes a TrackBar range of 0 to 300.
        AddSlider("Number of Cubes", 5, 300, 1, Function() CSng(settings.CubeCount), Sub(v) settings.CubeCount = CInt(v), "0")
        AddSlider("Cube Size", 20, 150, 1, Function() settings.CubeSize, Sub(v) settings.CubeSize = v, "0")
        AddSlider("Ring Speed", 0.0F, 3.0F, 100, Function() settings.OrbitSpeed, Sub(v) settings.OrbitSpeed = v, "0.00")
        AddSlider("Ring Tilt ( ° )", 0, 90, 1, Function() settings.OrbitTiltDeg, Sub(v) settings.OrbitTiltDeg = v, "0")
        AddSlider("Ring Spread ( ° )", 0, 45, 1, Function() settings.OrbitJitterDeg, Sub(v) settings.OrbitJitterDeg = v, "0")
        AddSlider("Cube Tumble", 0.0F, 5.0F, 100, Function() settings.CubeTumble, Sub(v) settings.CubeTumble = v, "0.00")
        AddSlider("Sphere Size", 100, 300, 1, Function() settings.BallRadius, Sub(v) settings.BallRadius = v, "0")
        AddSlider("Sphere Spin Speed", 0.0F, 2.0F, 100, Function() settings.BallSpinSpeed, Sub(v) settings.BallSpinSpeed = v, "0.00")
        AddColourPicker("Sphere Colour", Function() settings.BallColour, Sub(c) settings.BallColour = c)
        AddColourPicker(msBackgoundColourCaption, Function() settings.BackgroundColour, Sub(c) settings.BackgroundColour = c)
        Dim resetButton As New Button With {.Text = "Defaults", .AutoSize = True, .Cursor = Cursors.Hand}
        Dim okButton As New Button With {.Text = "OK", .AutoSize = True, .Cursor = Cursors.Hand, .DialogResult = DialogResult.OK}
        Dim cancelButton As New Button With {.Text = "Cancel", .AutoSize = True, .Cursor = Cursors.Hand, .DialogResult = DialogResult.Cancel}
        AddHandler resetButton.Click, AddressOf ResetToDefaults
        Me.AcceptButton = okButton
        Me.CancelButton = cancelButton
        Dim buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Dock = DockStyle.Fill, .Margin = New Padding(0, 12, 10, 10)}
        buttons.Controls.AddRange(New Control() {cancelButton, okButton, resetButton})
        ' RowCount here equals the number of editor rows AddRow created, so the buttons land in
        ' the row after the last editor.
        rows.Controls.Add(buttons, 0, rows.RowCount)
        rows.SetColumnSpan(buttons, 3)
        Me.Controls.Add(rows)
        ' The strip is found later by this Name through Me.Controls, both in the label click
        ' handler and in subApplyExtraChanges.
        Dim statusbar As New StatusStrip With {
            .Name = msStatusBarName,
            .SizingGrip = False,
            .Width = Me.Width,
            .BackColor = settings.StatusBarColour,
            .Cursor = Cursors.Hand
            }
        Dim oStatusStripLabel As New ToolStripStatusLabel With {
            .Name = "StatusBarLabel",
            .Text = "© Sam Porter ( && Claude ) ~ November 2026.",
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font(.Font.FontFamily, .Font.Size - 1, FontStyle.Italic),
            .Spring = False,
            .AutoSize = False,
            .Width = Me.Width - 20,
            .Height = 20
            }
        AddHandler oStatusStripLabel.Click, AddressOf oStatusStripLabel_Click
        statusbar.Items.Add(oStatusStripLabel)
        Me.Controls.Add(statusbar)
    End Sub
    ''' <summary>
    ''' The status bar colour is saved at once, outside the OK or Cancel flow that governs the other
    ''' settings.
    ''' </summary>
    Private Sub oStatusStripLabel_Click()
        Using dialog As New ColorDialog With {.Color = settings.StatusBarColour, .FullOpen = True}
            If dialog.ShowDialog() = DialogResult.OK Then
                Me.Controls(msStatusBarName).BackColor = dialog.Color
                settings.StatusBarColour = dialog.Color
                settings.Save()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' TrackBar holds only integers, so min, max and each value are multiplied by scale, and the
    ''' readout shows the setting using format.
    ''' </summary>
    Private Sub AddSlider(ByVal caption As String, ByVal min As Single, ByVal max As Single, ByVal scale As Integer, ByVal getter As Func(Of Single), ByVal setter As Action(Of Single), ByVal format As String)
        Dim track As New TrackBar With {.Minimum = CInt(min * scale), .Maximum = CInt(max * scale), .TickStyle = TickStyle.None, .Width = 280, .AutoSize = False, .Height = 30, .Cursor = Cursors.Hand}
        Dim readout As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left, .Padding = New Padding(0, 0, 10, 0)}
        Dim refresh As Action = Sub()
                                    ' Clamped to the track's range, so a stored CubeCount of 400
                                    ' puts the track at 300 while the label still shows 400.
                                    track.Value = Math.Max(track.Minimum, Math.Min(track.Maximum, CInt(getter() * scale)))
                                    readout.Text = getter().ToString(format)
                                End Sub
        ' Runs before the ValueChanged handler is attached, so this first sync writes nothing back
        ' and does not call applyChanges.
        refresh()
        refreshers.Add(refresh)
        ' A later refresh that moves the track, as in ResetToDefaults, raises this too, writing
        ' the scaled-back value into settings and calling applyChanges.
        AddHandler track.ValueChanged, Sub()
                                           ' Undoes the scaling: position 37 with scale 100 gives
                                           ' 0.37.
                                           Dim v As Single = track.Value / CSng(scale)
                                           setter(v)
                                           readout.Text = v.ToString(format)
                                           applyChanges()
                                       End Sub
        AddRow(caption, track, readout)
    End Sub
    Private Sub AddColourPicker(ByVal caption As String, ByVal getter As Func(Of Color), ByVal setter As Action(Of Color))
        Dim swatch As New Button With {.Width = 80, .Height = 26, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        Dim refresh As Action = Sub() swatch.BackColor = getter()
        refresh()
        refreshers.Add(refresh)
        ' The colour dialog opens on the current value; cancelling it leaves settings and the
        ' swatch unchanged.
        AddHandler swatch.Click, Sub()
                                     Using dialog As New ColorDialog With {.Color = getter(), .FullOpen = True}
                                         If dialog.ShowDialog(Me) = DialogResult.OK Then
                                             setter(dialog.Color)
                                             refresh()
                                             applyChanges()
                                             ' Only the background picker also repaints the main
                                             ' form, and it is recognised by its caption text.
                                             If caption = msBackgoundColourCaption Then
                                                 If moMainForm IsNot Nothing Then
                                                     moMainForm.BackColor = dialog.Color
                                                 End If
                                             End If

                                         End If
                                     End Using
                                 End Sub
        ' Passing Nothing leaves the third column of this row empty.
        AddRow(caption, swatch, Nothing)
    End Sub
    Private Sub AddRow(ByVal caption As String, ByVal editor As Control, ByVal extra As Control)
        Dim r As Integer = rows.RowCount
        ' RowCount is raised first so the new controls go into a row that exists.
        rows.RowCount += 1
        rows.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left, .Padding = New Padding(10, 0, 0, 0)}, 0, r)
        rows.Controls.Add(editor, 1, r)
        If extra IsNot Nothing Then
            rows.Controls.Add(extra, 2, r)
        End If
    End Sub
    Private Sub ResetToDefaults(ByVal sender As Object, ByVal e As EventArgs)
        ' Copies defaults into the same object, so every delegate and the caller keep the same
        ' reference; the values are not saved here.
        settings.CopyFrom(New CubeSettings())
        For Each refresh As Action In refreshers
            refresh()
        Next
        applyChanges()
        ' Needed because the status strip and main form colours are set directly, not through
        ' applyChanges.
        subApplyExtraChanges()
    End Sub
    ''' <summary>
    ''' OK keeps the edits in the settings file; any other way out puts back the values the dialog
    ''' opened with, on the running saver too.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        If Me.DialogResult = DialogResult.OK Then
            settings.Save()
        Else
            ' Rolls back into the same instance the caller holds, then re-applies the values so
            ' the running display matches again.
            settings.CopyFrom(original)
            applyChanges()
            subApplyExtraChanges()
        End If
        MyBase.OnFormClosed(e)
    End Sub
    Private Sub subApplyExtraChanges()
        ' Looks the strip up by the Name given at construction.
        Me.Controls(msStatusBarName).BackColor = settings.StatusBarColour
        If moMainForm IsNot Nothing Then
            moMainForm.BackColor = settings.BackgroundColour
        End If
    End Sub
End Class
