Imports System.Text.RegularExpressions
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The CONVUTMGEO command, as the host runs it, and the form it opens.</summary>
<Collection("forms")>
Public Class CommandTests
    ''' <summary>
    ''' Each test starts with Software\Valnero deleted, so the forms open with nothing saved and
    ''' earlier tests leave no choices or points behind.
    ''' </summary>
    Public Sub New()
        ClearSavedChoices()
    End Sub

    <Fact>
    Public Sub CommandOpensTheFormAndSairEndsIt()
        RunCommand(Function()
                       Dim form = Shown(Of FormCONVUTMGEO)()
                       If form Is Nothing Then Return False
                       Assert.Equal("Converte UTM para GEO", form.Text)
                       Click(form.CMDSAIR)
                       Return True
                   End Function)
        ' The constructor deleted this key, so it must have been created while the command ran.
        ' RunCommand returns only once the command's loop has ended, which needs S A I R to leave
        ' XTIPO at 0.
        Assert.NotNull(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Valnero"))
    End Sub

    ''' <summary>
    ''' A step that, once a FormCONVUTMGEO other than the last one is shown, checks the point in its
    ''' boxes (when one is given) and clicks the button that <paramref name="button"/> picks.
    ''' </summary>
    Private Shared Function OnNextForm(button As Func(Of FormCONVUTMGEO, Button), Optional x As String = Nothing, Optional y As String = Nothing) As Func(Of Boolean)
        ' A clicked form can stay visible for a tick before it closes. Waiting for a form other
        ' than Last means only a new FormCONVUTMGEO, shown on the command's next pass, moves the
        ' step on.
        Return Function()
                   Dim form = Shown(Of FormCONVUTMGEO)(Last)
                   If form Is Nothing Then Return False
                   If x IsNot Nothing Then Assert.Equal({x, y}, {form.TXTUTMX.Text, form.TXTUTMY.Text})
                   Last = form
                   Click(button(form))
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Kept across the steps of one run and across tests. Each pass of the command shows a new
    ''' instance, so an old value never matches it.
    ''' </summary>
    Private Shared Last As FormCONVUTMGEO

    <Fact>
    Public Sub IndicarShowsTheTypedPoint()
        ' The stub editor reads this line as the indicated point. GR_PONTO formats both
        ' coordinates with "0.000", so 7401234.5 comes back as "7401234.500".
        Console.SetIn(New IO.StringReader("712345.678,7401234.5" & vbLf))
        RunCommand(OnNextForm(Function(f) f.BTINDIPT), OnNextForm(Function(f) f.CMDSAIR, "712345.678", "7401234.500"))
    End Sub

    <Fact>
    Public Sub SelecionarShowsTheNearestPointAndCancelKeepsIt()
        ' The points go straight into the stub drawing before the command runs, so GetEntity has
        ' points to choose from.
        Dim drawing = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using transaction = drawing.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = transaction.GetObject(drawing.CurrentSpaceId, OpenMode.ForWrite)
            space.AppendEntity(New DBPoint(New Point3d(700000.125, 7500000.5, 0)))
            space.AppendEntity(New DBPoint(New Point3d(700100, 7500100, 0)))
        End Using
        ' The first pick is near the first point; the second answer is empty, which cancels.
        Console.SetIn(New IO.StringReader("700010,7500010" & vbLf & vbLf))
        ' The pick at 700010,7500010 is about 13.7 from the first point and 127.3 from the second,
        ' so the first is selected. The cancelled second pick skips GR_PONTO, so the third form
        ' still shows that point.
        RunCommand(OnNextForm(Function(f) f.BTSELEPT),
                   OnNextForm(Function(f) f.BTSELEPT, "700000.125", "7500000.500"),
                   OnNextForm(Function(f) f.CMDSAIR, "700000.125", "7500000.500"))
    End Sub

    <Fact>
    Public Sub MarcarAddsTheComputedPointToTheDrawing()
        ' The stub's AppendEntity writes each added point to the console, so output is captured to
        ' see what MARCAR added. The local is named console, so the class is reached through
        ' System.
        Dim console = New IO.StringWriter()
        Dim standardOut = System.Console.Out
        System.Console.SetOut(console)
        Try
            RunCommand(AddressOf ToGeographicForm,
                       AddressOf Calcular(Of FormCONVGEOUTM),
                       Function()
                           Dim geo = Shown(Of FormCONVGEOUTM)()
                           If geo Is Nothing OrElse geo.TXTUTMX.Text = "" Then Return False
                           Click(geo.BTMARCAPT)
                           Return True
                       End Function,
                       AddressOf Sair(Of FormCONVUTMGEO))
        Finally
            System.Console.SetOut(standardOut)
        End Try
        ' These are the figures of the geographic form's sample, so the marked point is the
        ' computed XUTMX/XUTMY at Z 0.
        Assert.Contains("(575819.517,9442707.661,0.000)", console.ToString())
    End Sub

    ''' <summary>Convergence in degrees and scale factor, read from the form's report.</summary>
    Private Shared Function Report(form As FormCONVUTMGEO) As (Convergence As Double, K As Double)
        ' The sign is its own group and applies to the whole value, so -0°59' stays negative
        ' though its degrees are 0. For example, 0°59'37.68" gives 0 + 59/60 + 37.68/3600 =
        ' 0.9938.
        Dim cm = Regex.Match(form.RTCONV.Text, "Convergência Meridiana = ([+-])(\d+)°(\d+)'([\d.]+)""")
        Dim value = CInt(cm.Groups(2).Value) + CInt(cm.Groups(3).Value) / 60 + Val(cm.Groups(4).Value) / 3600
        Dim k = Regex.Match(form.RTCONV.Text, "Fator de Escala K = ([\d.]+)").Groups(1).Value
        Return (If(cm.Groups(1).Value = "-", -value, value), Val(k))
    End Function

    <Fact>
    Public Sub ConvergenceAndScaleFactorUseTheZonesCentralMeridian()
        Dim form As FormCONVUTMGEO = Nothing
        ' Each CALCULAR is followed by a message box that CloseMessage shuts before the next step
        ' reads RTCONV. The same form stays shown, so it is kept in form.
        RunCommand(Function()
                       form = Shown(Of FormCONVUTMGEO)()
                       If form Is Nothing Then Return False
                       form.TXTUTMX.Text = "500000"
                       form.TXTUTMY.Text = "7400000"
                       Click(form.CMDCALCULA)
                       Return True
                   End Function,
                   AddressOf CloseMessage,
                   Function()
                       ' At the central meridian, 45 W.
                       Assert.Contains("Fator de Escala K = 0.99960000", form.RTCONV.Text)
                       ' Easting 500000 is the false easting, so the point lies on the central
                       ' meridian, where K is UTM's 0.9996 and convergence is zero to a thousandth
                       ' of a second.
                       Assert.InRange(Report(form).Convergence, -0.001 / 3600, 0.001 / 3600)
                       ' 262300 m from the central meridian, K rises to about 0.9996 × (1 +
                       ' 262300²/(2R²)) ≈ 1.000448, with R near 6370 km. In the south here,
                       ' convergence comes out -0°59'37.7".
                       form.TXTUTMX.Text = "762300"
                       form.TXTUTMY.Text = "7468000"
                       Click(form.CMDCALCULA)
                       Return True
                   End Function,
                   AddressOf CloseMessage,
                   Function()
                       Assert.Contains("Convergência Meridiana = -0°59'", form.RTCONV.Text)
                       Assert.InRange(Report(form).Convergence, -0.9938 - 0.00001, -0.9938 + 0.00001)
                       Assert.InRange(Report(form).K, 1.00044523 - 0.000001, 1.00044523 + 0.000001)
                       Click(form.CMDSAIR)
                       Return True
                   End Function)
    End Sub

    <Fact>
    Public Sub ChoicesSurviveSairAndANewForm()
        ' The choices are stored when S A I R closes the form. The second RunCommand runs without
        ' the constructor clearing in between, so its form reads them back.
        RunCommand(Function()
                       Dim form = Shown(Of FormCONVUTMGEO)()
                       If form Is Nothing Then Return False
                       form.ComboBox2.SelectedIndex = 0
                       form.ComboBox3.SelectedIndex = 2
                       form.ComboBox4.SelectedIndex = 0
                       form.ComboBox5.SelectedIndex = 1
                       form.ComboBox8.SelectedIndex = 3
                       Click(form.CMDSAIR)
                       Return True
                   End Function)
        ' Every choice is saved under the name that the next form reads.
        Dim saved = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Valnero").GetValueNames()
        ' Superset lets the key hold other values too. The eight names include combos not touched
        ' here.
        Assert.Superset(New HashSet(Of String) From {"VXIDATUM", "VXIMC", "VXIEW", "VXIHE", "VXIARQU", "VXISEP", "VXIEXT", "VXIARQG"}, saved.ToHashSet())
        RunCommand(Function()
                       Dim form = Shown(Of FormCONVUTMGEO)()
                       If form Is Nothing Then Return False
                       ' The texts show what the indexes stand for: ComboBox2 index 0 is SAD-69,
                       ' ComboBox3 index 2 is 27-21W and ComboBox4 index 0 is N.
                       Assert.Equal("SAD-69", form.ComboBox2.Text)
                       Assert.Equal("27-21W", form.ComboBox3.Text)
                       Assert.Equal("N", form.ComboBox4.Text)
                       Assert.Equal(1, form.ComboBox5.SelectedIndex)
                       Assert.Equal(3, form.ComboBox8.SelectedIndex)
                       Click(form.CMDSAIR)
                       Return True
                   End Function)
    End Sub
End Class
