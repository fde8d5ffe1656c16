<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings file lies under ApplicationData, which Mono takes from $XDG_CONFIG_HOME: tests/run
''' points that at a new temporary folder, away from the user's own settings.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' Path of the settings file; the bad-lines test writes it directly and expects
    ''' CubeSettings.Load to read it, so it must stay the same file the settings class uses.
    ''' </summary>
    Private Shared ReadOnly SettingsFile As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "Screensavers", "Cubes & Sphere.Settings.INI")

    ''' <summary>
    ''' Reflection compares every public field, so a field added to CubeSettings is checked by both
    ''' callers without editing them; properties are not compared.
    ''' </summary>
    Private Shared Sub AssertSameFields(expected As CubeSettings, actual As CubeSettings)
        For Each field As FieldInfo In GetType(CubeSettings).GetFields()
            Assert.Equal(field.GetValue(expected), field.GetValue(actual))
        Next
    End Sub

    ''' <summary>
    ''' Each value must differ from its default, or the Defaults test cannot notice a field that
    ''' Defaults fails to reset.
    ''' </summary>
    Private Shared Function Changed() As CubeSettings
        Return New CubeSettings With {
            .CubeCount = 123, .CubeSize = 45, .OrbitSpeed = 1.25F, .OrbitTiltDeg = 33, .OrbitJitterDeg = 12,
            .CubeTumble = 2.5F, .BallRadius = 180, .BallSpinSpeed = 0.75F, .BallColour = Color.FromArgb(10, 20, 30),
            .BackgroundColour = Color.FromArgb(40, 50, 60), .StatusBarColour = Color.FromArgb(70, 80, 90)}
    End Function

    <Fact>
    Public Sub SaveThenLoadGivesBackEveryField()
        Dim saved As CubeSettings = Changed()
        saved.Save()
        AssertSameFields(saved, CubeSettings.Load())
    End Sub

    <Fact>
    Public Sub LoadKeepsTheDefaultOfEachBadLineAndReadsTheRest()
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllLines(SettingsFile, {"CubeCount=99999999999", "BallRadius=big", "Unknown=5", "no separator",
                                          "CubeSize=99", "BallColour=-65536"})
        ' Only the two defaults and the two later values are checked, which shows a bad line
        ' neither stops reading nor changes its field.
        Dim loaded As CubeSettings = CubeSettings.Load()
        Assert.Equal(New CubeSettings().CubeCount, loaded.CubeCount)
        Assert.Equal(New CubeSettings().BallRadius, loaded.BallRadius)
        Assert.Equal(99.0F, loaded.CubeSize)
        ' Compared through ToArgb, because a colour built from an ARGB number is not Equal to the
        ' named Color.Red.
        Assert.Equal(Color.Red.ToArgb(), loaded.BallColour.ToArgb())
    End Sub

    ''' <summary>
    ''' Shows the dialog modally, as the program does, and runs act once it is up; act closes it.
    ''' </summary>
    Private Shared Sub ShowAndDo(form As SettingsForm, act As Action(Of SettingsForm))
        ' Shown is raised inside ShowDialog's modal loop, so act must close the form or ShowDialog
        ' never returns.
        AddHandler form.Shown, Sub() act(form)
        form.ShowDialog()
        ' Closing a modal dialog does not dispose it.
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Walks depth-first, yielding each control before its children, so First returns the earliest
    ''' match in Controls order.
    ''' </summary>
    Private Shared Iterator Function All(Of T As Control)(parent As Control) As IEnumerable(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then Yield CType(child, T)
            For Each inner As T In All(Of T)(child)
                Yield inner
            Next
        Next
    End Function

    Private Shared Sub Click(form As Form, text As String)
        ' First throws if no button has exactly this text.
        All(Of Button)(form).First(Function(b) b.Text = text).PerformClick()
    End Sub

    <Fact>
    Public Sub OkSavesAMovedSlider()
        ' Without the file, Load starts from defaults rather than from values an earlier test
        ' saved.
        File.Delete(SettingsFile)
        ShowAndDo(New SettingsForm(CubeSettings.Load(), Sub()
                                                        End Sub, Nothing),
                  Sub(form)
                      All(Of TrackBar)(form).First().Value = 77
                      Click(form, "OK")
                  End Sub)
        Assert.Equal(77, CubeSettings.Load().CubeCount)
    End Sub

    <Fact>
    Public Sub CancelPutsBackTheOpeningValuesOnTheRunningSaver()
        Dim settings As New CubeSettings With {.CubeCount = 40}
        Dim mainForm As New Form With {.BackColor = settings.BackgroundColour}
        Dim appliedCounts As New List(Of Integer)
        ' The apply callback records CubeCount on each call, so the last entry shows what the
        ' running saver was last given.
        ShowAndDo(New SettingsForm(settings, Sub() appliedCounts.Add(settings.CubeCount), mainForm),
                  Sub(form)
                      All(Of TrackBar)(form).First().Value = 200
                      ' What the background colour picker does with a picked colour.
                      settings.BackgroundColour = Color.Red
                      mainForm.BackColor = Color.Red
                      Click(form, "Cancel")
                  End Sub)
        Assert.Equal(40, settings.CubeCount)
        ' Cancel must reapply the opening count of 40 after the slider set 200.
        Assert.Equal(40, appliedCounts.Last())
        Assert.Equal(Color.Black, settings.BackgroundColour)
        Assert.Equal(Color.Black, mainForm.BackColor)
    End Sub

    <Fact>
    Public Sub DefaultsSetsEveryFieldToANewSettingsValue()
        Dim settings As CubeSettings = Changed()
        Dim afterDefaults As CubeSettings = Nothing
        ShowAndDo(New SettingsForm(settings, Sub()
                                             End Sub, Nothing),
                  Sub(form)
                      Click(form, "Defaults")
                      ' The snapshot is taken before Close, so it reflects Defaults alone.
                      afterDefaults = settings.Clone()
                      form.Close()
                  End Sub)
        AssertSameFields(New CubeSettings(), afterDefaults)
    End Sub

End Class
