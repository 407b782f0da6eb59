Imports System.IO

''' <summary>The conversions, each through its form as a user drives it. Figures: shared/NOTES.md.</summary>
<Collection("forms")>
Public Class ConversionTests
    ''' <summary>
    ''' Each test begins with no saved choices, so the forms open on the defaults that the expected
    ''' figures rely on.
    ''' </summary>
    Public Sub New()
        ClearSavedChoices()
    End Sub

    <Fact>
    Public Sub UtmToGeographicTakesDatumAndHemisphere()
        Dim form As FormCONVUTMGEO = Nothing
        ' The defaults convert to the same figures as the file test's point 762300,7468000. For
        ' example, 42°26'36.427" W is 42 + 26/60 + 36.427/3600 = 42.44345199, negative for west.
        RunCommand(AddressOf Calcular(Of FormCONVUTMGEO),
                   AddressOf CloseMessage,
                   Function()
                       form = Shown(Of FormCONVUTMGEO)()
                       Assert.Contains("LONGITUDE = 42°26'36.427""W", form.RTCONV.Text)
                       Assert.Contains("= -42.44345199", form.RTCONV.Text)
                       Assert.Contains("LATITUDE.. = 22°52'31.358""S", form.RTCONV.Text)
                       Assert.Contains("= -22.87537713", form.RTCONV.Text)
                       ' ComboBox2 index 0, SAD-69, shifts the result by about 0.00001° in
                       ' longitude and 0.00008° in latitude, roughly 9 m north.
                       form.ComboBox2.SelectedIndex = 0
                       Click(form.CMDCALCULA)
                       Return True
                   End Function,
                   AddressOf CloseMessage,
                   Function()
                       Assert.Contains("= -42.44346271", form.RTCONV.Text)
                       Assert.Contains("= -22.87529832", form.RTCONV.Text)
                       ' North: the northing is taken as it is, the mirror of 7468000 S.
                       form.ComboBox2.SelectedIndex = 3
                       form.ComboBox4.SelectedIndex = 0
                       form.TXTUTMY.Text = "2532000"
                       Click(form.CMDCALCULA)
                       Return True
                   End Function,
                   AddressOf CloseMessage,
                   Function()
                       Assert.Contains("LATITUDE.. = 22°52'31.358""N", form.RTCONV.Text)
                       Assert.Contains("= 22.87537713", form.RTCONV.Text)
                       ' On the equator itself.
                       form.TXTUTMY.Text = "0"
                       Click(form.CMDCALCULA)
                       Return True
                   End Function,
                   AddressOf CloseMessage,
                   Function()
                       Assert.Contains("LONGITUDE = 42°38'36.403""W", form.RTCONV.Text)
                       Assert.Contains("= -42.64344529", form.RTCONV.Text)
                       Click(form.CMDSAIR)
                       Return True
                   End Function)
    End Sub

    <Fact>
    Public Sub UtmFileIsConvertedInTheChosenFormats()
        ' Mono's file dialog falls back to the desktop when the folder it used last is gone, and opens
        ' nothing where the desktop is missing too.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        ' A fresh folder per run keeps earlier runs' output files from being read as this run's
        ' results.
        Dim folder = Path.Combine(Path.GetTempPath(), "convutmgeo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file1A = Path.Combine(folder, "pontos.txt")
        Dim file1B = Path.Combine(folder, "pontos1b.txt")
        ' Only P1 and P3 reach the outputs. The line starting with *, the one without a comma and
        ' the one with a single coordinate are left out, and P3's third field, 10.5, is copied to
        ' the end.
        File.WriteAllLines(file1A, {"P1,762300,7468000", "*P2,762300,7468000", "SEM VIRGULA", "SO X,762300", "P3,500000,7400000,10.5"})
        ' The same points with Y before X, read with ComboBox5 at index 1.
        File.WriteAllLines(file1B, {"P1,7468000,762300", "*P2,7468000,762300", "SEM VIRGULA", "SO Y,7468000", "P3,7400000,500000,10.5"})
        Dim decimal2A = {"P1,-42.44345199,-22.87537713", "P3,-45.00000000,-23.51019472,10.5"}
        ' ComboBox8 index 0 writes degrees-minutes-seconds as longitude,latitude, 1 swaps them, 2
        ' writes decimal longitude,latitude and 3 swaps those. P3 at easting 500000 lands exactly
        ' on 45°0'00.000" W.
        Dim cases = {
            (file1A, 0, {"P1,42°26'36.427""W,22°52'31.358""S", "P3,45°0'00.000""W,23°30'36.701""S,10.5"}),
            (file1A, 1, {"P1,22°52'31.358""S,42°26'36.427""W", "P3,23°30'36.701""S,45°0'00.000""W,10.5"}),
            (file1A, 2, decimal2A),
            (file1A, 3, {"P1,-22.87537713,-42.44345199", "P3,-23.51019472,-45.00000000,10.5"}),
            (file1B, 2, decimal2A)}
        Dim form As FormCONVUTMGEO = Nothing
        ' Cancelling the dialog, with no file remembered yet, converts nothing.
        Dim steps As New List(Of Func(Of Boolean)) From {
            Function()
                Dim first = Shown(Of FormCONVUTMGEO)()
                If first IsNot Nothing Then Click(first.CMDSELECIONA)
                Return first IsNot Nothing
            End Function,
            Function() PickFile(Nothing)}
        For Each c In cases
            ' The path is taken from the tuple here, so the lambdas below, run later by the timer,
            ' use this case's file.
            Dim input = c.Item1
            steps.Add(Function()
                          form = Shown(Of FormCONVUTMGEO)()
                          If form Is Nothing Then Return False
                          form.ComboBox5.SelectedIndex = If(input = file1A, 0, 1)
                          form.ComboBox8.SelectedIndex = c.Item2
                          Click(form.CMDSELECIONA)
                          Return True
                      End Function)
            steps.Add(Function() PickFile(input))
            ' Each conversion raises two message boxes, and both are closed before the output is
            ' read.
            steps.Add(AddressOf CloseMessage)
            steps.Add(AddressOf CloseMessage)
            steps.Add(Function()
                          ' The output sits beside the input, with the extension dropped and
                          ' -CONV.TXT added, so pontos.txt gives pontos-CONV.TXT. Both file1A
                          ' cases read it as exactly their lines.
                          Assert.Equal(c.Item3, File.ReadAllLines(Path.ChangeExtension(input, Nothing) & "-CONV.TXT"))
                          Return True
                      End Function)
        Next
        steps.Add(Function()
                      ' form is the one the last case's step found, still shown since converting
                      ' leaves it open.
                      Click(form.CMDSAIR)
                      Return True
                  End Function)
        RunCommand(steps.ToArray())
        ' The file opened last, file1B, is remembered under the CONVUTMGEO subkey as VXARQR.
        Assert.Equal(file1B, Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Valnero\CONVUTMGEO").GetValue("VXARQR"))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub GeographicToUtmInBothHemispheres()
        Dim geo As FormCONVGEOUTM = Nothing
        Dim steps As New List(Of Func(Of Boolean)) From {
            AddressOf ToGeographicForm,
            AddressOf Calcular(Of FormCONVGEOUTM),
            Function()
                geo = Shown(Of FormCONVGEOUTM)()
                ' CALCULAR is a posted click, so the step waits until TXTUTMX has been filled.
                If geo Is Nothing OrElse geo.TXTUTMX.Text = "" Then Return False
                ' The form's sample: 38°18'57.660" W, 5°2'29.430" S, SIRGAS2000.
                Assert.Equal("575819.517", geo.TXTUTMX.Text)
                Assert.Equal("9442707.661", geo.TXTUTMY.Text)
                Assert.Contains("UTM X  = 575819.517", geo.RTCONV.Text)
                Assert.Contains("UTM Y  = 9442707.661", geo.RTCONV.Text)
                geo.TXTLOG.Text = "10" : geo.TXTLOM.Text = "0" : geo.TXTLOS.Text = "0"
                geo.ComboBox5.SelectedIndex = 0
                geo.ComboBox2.SelectedIndex = 2
                Return True
            End Function}
        ' WGS-84 at 10°0'0" E: 45° N, then less than one degree south, where the minutes keep the
        ' hemisphere's sign, then the equator itself.
        Dim cases = {("45", "0", 0, "578815.303", "4983436.768"),
                     ("0", "30", 1, "611276.441", "9944726.488"),
                     ("0", "0", 0, "611280.651", "0.000")}
        ' Each check waits until TXTUTMX differs from the previous case's easting. Every case
        ' therefore needs a new easting, as 578815.303, 611276.441 and 611280.651 are.
        Dim before = "575819.517"
        For Each c In cases
            ' Copied per case, because before changes again at the end of the loop, before any
            ' step runs.
            Dim previous = before
            steps.Add(Function()
                          geo.TXTLAG.Text = c.Item1 : geo.TXTLAM.Text = c.Item2 : geo.TXTLAS.Text = "0"
                          ' Index 0 is north and 1 is south, as the expected northings show.
                          geo.ComboBox6.SelectedIndex = c.Item3
                          Click(geo.CMDCALCULA)
                          Return True
                      End Function)
            steps.Add(Function()
                          If geo.TXTUTMX.Text = previous Then Return False
                          ' One degree east of the central meridian, the easting is 500000 plus
                          ' about 111.3 km × cos(latitude): 78815 at 45° N, 111281 at the equator.
                          ' For 0°30' S the northing is 10000000 less about 55273.
                          Assert.Equal(c.Item4, geo.TXTUTMX.Text)
                          Assert.Equal(c.Item5, geo.TXTUTMY.Text)
                          Return True
                      End Function)
            before = c.Item4
        Next
        steps.Add(AddressOf Sair(Of FormCONVGEOUTM))
        RunCommand(steps.ToArray())
    End Sub

    <Fact>
    Public Sub CentralMeridianGivesItsZone()
        RunCommand(AddressOf ToGeographicForm,
                   Function()
                       Dim geo = Shown(Of FormCONVGEOUTM)()
                       If geo Is Nothing Then Return False
                       ' The zone box updates at once, so it is checked in the same step. Zone z
                       ' has central meridian 6z − 183, so 75 W (-75) gives 18 and 45 W gives 23.
                       geo.ComboBox7.SelectedItem = "75"
                       Assert.Equal("18", geo.TXTFUSO.Text)
                       geo.ComboBox7.SelectedItem = "45"
                       Assert.Equal("23", geo.TXTFUSO.Text)
                       Click(geo.CMDSAIR)
                       Return True
                   End Function)
    End Sub

    <Fact>
    Public Sub ComboBox1SwitchesBetweenTheForms()
        RunCommand(AddressOf ToGeographicForm,
                   Function()
                       Dim geo = Shown(Of FormCONVGEOUTM)()
                       If geo Is Nothing Then Return False
                       ' The form left behind is hidden, and Shown skips forms that are not
                       ' visible.
                       Assert.Null(Shown(Of FormCONVUTMGEO)())
                       ' Choose posts the change, since switching opens the other form as a modal
                       ' dialog and the tick must return.
                       Choose(geo.ComboBox1, 1)
                       Return True
                   End Function,
                   Function()
                       Dim utm = Shown(Of FormCONVUTMGEO)()
                       If utm Is Nothing Then Return False
                       Assert.Null(Shown(Of FormCONVGEOUTM)())
                       Click(utm.CMDSAIR)
                       Return True
                   End Function)
    End Sub

    <Fact>
    Public Sub GeographicFormReopenedWithASavedPointConvertsIt()
        Using saved = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Valnero")
            ' The saved easting 500000 lies on the central meridian, so the longitude comes out as
            ' 45°0'00.000" W.
            saved.SetValue("VXTIPO", 1, Microsoft.Win32.RegistryValueKind.DWord)
            saved.SetValue("VXUTMX", "500000.000")
            saved.SetValue("VXUTMY", "7400000.000")
        End Using
        ' The saved point sends FormCONVGEOUTM to "UTM -> Geografica", through a FormCONVUTMGEO.
        RunCommand(AddressOf ToGeographicForm,
                   AddressOf Sair(Of FormCONVUTMGEO),
                   AddressOf Calcular(Of FormCONVGEOUTM),
                   Function()
                       Dim geo = Shown(Of FormCONVGEOUTM)()
                       ' The step waits for TXTLOG, since CALCULAR is posted. 7400000 S gives
                       ' 23°30'36.701", P3's latitude in the file test: 23 + 30/60 + 36.701/3600 =
                       ' 23.51019472.
                       If geo Is Nothing OrElse geo.TXTLOG.Text = "" Then Return False
                       Assert.Equal({"45", "0", "00.000", "23", "30", "36.701"}, {geo.TXTLOG.Text, geo.TXTLOM.Text, geo.TXTLOS.Text, geo.TXTLAG.Text, geo.TXTLAM.Text, geo.TXTLAS.Text})
                       Assert.Contains("UTM X ......  = 500000.000", geo.RTCONV.Text)
                       Assert.Contains("LATITUDE = 23°30'36.701"" S", geo.RTCONV.Text)
                       Click(geo.CMDSAIR)
                       Return True
                   End Function)
    End Sub
End Class
