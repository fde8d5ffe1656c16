Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Public Class CubeSettings
    Public CubeCount As Integer = 60
    Public CubeSize As Single = 60.0F
    Public OrbitSpeed As Single = 0.6F
    Public OrbitTiltDeg As Single = 20.0F
    Public OrbitJitterDeg As Single = 8.0F
    Public CubeTumble As Single = 1.2F
    Public BallRadius As Single = 250.0F
    Public BallSpinSpeed As Single = 0.3F
    Public BallColour As Color = Color.FromArgb(235, 240, 255)    'a cool white
    Public BackgroundColour As Color = Color.Black
    Public StatusBarColour As Color = Color.FromName("LightBlue")

    'one INI file for everything
    Private Shared ReadOnly FilePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "Screensavers", "Cubes & Sphere.Settings.INI")

    'every public field; Save/Load move them all with reflection
    Private Shared ReadOnly Fields As FieldInfo() =
        GetType(CubeSettings).GetFields(BindingFlags.Instance Or BindingFlags.Public)

    'a fresh copy, for experimenting without touching the live settings
    Public Function Clone() As CubeSettings
        ' Every field is a value type, so the shallow copy shares nothing with the original.
        Return CType(MemberwiseClone(), CubeSettings)
    End Function

    'becomes the same values as another, leaving the file on disk untouched
    Public Sub CopyFrom(other As CubeSettings)
        For Each field As FieldInfo In Fields
            field.SetValue(Me, field.GetValue(other))
        Next
    End Sub

    'writes it out, one setting per line
    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        Dim lines = Fields.Select(Function(field) field.Name & "=" & FormatValue(field.GetValue(Me)))
        File.WriteAllLines(FilePath, lines)
    End Sub

    'reads the file back - a missing file or an unknown setting just leaves the defaults alone
    Public Shared Function Load() As CubeSettings
        Dim result As New CubeSettings
        If Not File.Exists(FilePath) Then Return result
        ' If reading fails, every setting falls back to its default.
        Try
            For Each line As String In File.ReadAllLines(FilePath)
                Dim separator As Integer = line.IndexOf("="c)
                ' This skips lines with no "=" and lines with an empty name. When a name
                ' repeats, the last line wins.
                If separator <= 0 Then Continue For

                Dim name As String = line.Substring(0, separator).Trim()
                Dim text As String = line.Substring(separator + 1).Trim()
                Dim field As FieldInfo = Fields.FirstOrDefault(Function(f) f.Name = name)
                If field Is Nothing Then Continue For

                ' A bad or out-of-range value keeps only that setting's default, and the
                ' remaining lines still load.
                Try
                    field.SetValue(result, ParseValue(field.FieldType, text))
                Catch ex As FormatException
                Catch ex As OverflowException
                End Try
            Next
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
        Return result
    End Function

    'just enough of a round-trip for the handful of field types used here
    Private Shared Function FormatValue(value As Object) As String
        ' Colours are stored as a signed ARGB integer, so black is saved as -16777216. A named
        ' colour such as LightBlue comes back unnamed and no longer compares equal to
        ' Color.FromName("LightBlue").
        If TypeOf value Is Color Then Return CType(value, Color).ToArgb().ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ParseValue(type As Type, text As String) As Object
        If type Is GetType(Integer) Then Return Integer.Parse(text, CultureInfo.InvariantCulture)
        If type Is GetType(Single) Then Return Single.Parse(text, CultureInfo.InvariantCulture)
        If type Is GetType(Color) Then Return Color.FromArgb(Integer.Parse(text, CultureInfo.InvariantCulture))
        ' A new field type needs a case here and in FormatValue; otherwise this exception is
        ' caught and that setting always loads as its default.
        Throw New FormatException()
    End Function
End Class
