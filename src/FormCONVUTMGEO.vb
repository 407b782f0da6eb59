' Converts UTM easting and northing to geographic latitude and longitude, either for one point
' typed into TXTUTMX and TXTUTMY or for each usable line of a comma-separated text file, and adds
' the meridian convergence and scale factor to each result. Load first reads the datum,
' central-meridian, hemisphere and file-layout indices from a registry key into fields. The combo
' boxes then show those indices, their change handlers keep the fields in step, and each of the
' three closing buttons writes them back. CALCULA_UTMGEO does the inverse projection and leaves
' its results in the VV* fields and in RTCONV. CALCULA_CONVERGENCIA_FATORDEESCALA is called after
' it with those decimal degrees and appends its own lines. Choosing the other direction in
' ComboBox1 hides this form and opens FormCONVGEOUTM, with ICONV, XTIPO and the UTM text shared
' through ModuleCONVUTMGEO.
Imports System.IO
Imports Microsoft.Win32

Public Class FormCONVUTMGEO
    ''' <summary>
    ''' Load sets this to π, and DEGGMS and GMSDEG set it again to 4·atan(1). CALCULA_UTMGEO divides
    ''' by it to turn radians into degrees, so it must be set before any conversion runs.
    ''' </summary>
    Dim PI As Double
    Dim XFATORESCALA As String
    ''' <summary>
    ''' The index into these two labels is ModuleCONVUTMGEO.ICONV: 0 is geographic to UTM (handled
    ''' by the other form) and 1 is UTM to geographic (handled here).
    ''' </summary>
    Dim XLCONV(1) As String
    ''' <summary>
    ''' The order must match the XIDATUM branches in CALCULA_UTMGEO: 0 SAD-69, 1 Córrego Alegre, 2
    ''' WGS-84, 3 SIRGAS2000.
    ''' </summary>
    Dim XLDATUM(3) As String
    Dim XLNS(1) As String
    Dim XLEW(1) As String
    ''' <summary>
    ''' These are central-meridian degrees as text, kept in the same order as the XLFM labels. The
    ''' ComboBox3 index IMC therefore picks the meridian directly, e.g. IMC 6 gives "45" and the
    ''' label "23-45W". Val turns the text into the number that CALCULA_UTMGEO makes negative for
    ''' "W".
    ''' </summary>
    Dim XLMC(14) As String
    Dim XLFM(14) As String
    Dim XLFU(14) As String
    ''' <summary>
    ''' These are input-file layouts chosen by IARQU: 0 reads field 2 as X and field 3 as Y, and 1
    ''' swaps them.
    ''' </summary>
    Dim XLARU(1) As String
    ''' <summary>
    ''' These are output-file layouts chosen by IARQG. The four PrintLine branches in
    ''' CMDSELECIONA_Click follow the index, not the label text.
    ''' </summary>
    Dim XLARG(3) As String
    ''' <summary>
    ''' IARQU, IARQG, ISEP, IEXT, IDATUM, IMC, IEW and IHE are combo indices that LE_VAR_REGX loads
    ''' and GR_VAR_REGX saves. Each must stay within its array's bounds, because Load indexes the
    ''' label arrays with them.
    ''' </summary>
    Dim IARQU As Short
    Dim IARQG As Short
    Dim XLSEP(0) As String
    Dim XLEXT(0) As String
    Dim ISEP As Short
    Dim IEXT As Short
    Dim IDATUM As Short
    Dim IMC As Short
    Dim IHE As Short
    Dim ILX As Short
    Dim ILY As Short
    Dim IEW As Short
    ''' <summary>
    ''' This is True only while CALCULA_UTMGEO formats its results, and it is reset to False before
    ''' that method returns.
    ''' </summary>
    Dim FLAGCALCULA As Boolean

    ''' <summary>
    ''' These hold decimal degrees, negative for south and west. CALCULA_UTMGEO writes them, the
    ''' file loop prints them, and they are passed on to CALCULA_CONVERGENCIA_FATORDEESCALA.
    ''' </summary>
    Dim VVLATDEC As Double
    Dim VVLONDEC As Double
    ''' <summary>
    ''' VVNS is "N" or "S" from ComboBox4. VVEW is set to "W" by every caller in this form.
    ''' CALCULA_UTMGEO reads these fields, not its own parameters, when it appends hemisphere
    ''' letters.
    ''' </summary>
    Dim VVNS As String
    Dim VVEW As String
    Dim VVCM As String
    Dim VVFE As String
    Dim VVMC As String
    ''' <summary>
    ''' GMS1 strings end with the hemisphere letter, e.g. 42°26'24.000"W. GMS2 strings carry a
    ''' leading "-" for S or W instead.
    ''' </summary>
    Dim VVLATGMS1 As String
    Dim VVLATGMS2 As String
    Dim VVLONGMS1 As String
    Dim VVLONGMS2 As String
    Dim VVPT As String
    Dim VVUTMX As String
    Dim VVUTMY As String
    Dim VVUTMZ As String

    ''' <summary>
    ''' FLAGUG1 marks single-point mode and FLAGUG2 marks file mode. CALCULA_UTMGEO uses them to
    ''' decide between printing the point name and inserting a blank line.
    ''' </summary>
    Dim FLAGUG1 As Boolean
    Dim FLAGUG2 As Boolean

    Private Sub FormCONVUTMGEO_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The registry values must be read before the combo boxes are filled, because the
        ' SelectedIndex and Text assignments below use the indices it loads.
        Call LE_VAR_REGX()
        FLAGCALCULA = False

        XLCONV(0) = "Geografica -> UTM"
        XLCONV(1) = "UTM -> Geografica"
        ModuleCONVUTMGEO.ICONV = 1
        ComboBox1.Items.AddRange(XLCONV)
        ' Moving from no selection to index 1 fires ComboBox1_SelectedIndexChanged, which fills
        ' the UTM text boxes with sample values. The later assignment at the XTIPO check repeats
        ' the same index, so it does not fire the handler again.
        ComboBox1.SelectedIndex = ModuleCONVUTMGEO.ICONV

        XLDATUM(0) = "SAD-69"
        XLDATUM(1) = "Córrego Alegre"
        XLDATUM(2) = "WGS-84"
        XLDATUM(3) = "SIRGAS2000"
        ComboBox2.Items.AddRange(XLDATUM)
        ' This fires ComboBox2_TextChanged, which copies the index back into IDATUM. A stored
        ' index outside 0–3 cannot be selected.
        ComboBox2.SelectedIndex = IDATUM

        XLMC(0) = "09"
        XLMC(1) = "15"
        XLMC(2) = "21"
        XLMC(3) = "27"
        XLMC(4) = "33"
        XLMC(5) = "39"
        XLMC(6) = "45"
        XLMC(7) = "51"
        XLMC(8) = "57"
        XLMC(9) = "63"
        XLMC(10) = "69"
        XLMC(11) = "75"
        XLMC(12) = "81"
        XLMC(13) = "87"
        XLMC(14) = "93"

        XLFM(0) = "29-09W"
        XLFM(1) = "28-15W"
        XLFM(2) = "27-21W"
        XLFM(3) = "26-27W"
        XLFM(4) = "25-33W"
        XLFM(5) = "24-39W"
        XLFM(6) = "23-45W"
        XLFM(7) = "22-51W"
        XLFM(8) = "21-57W"
        XLFM(9) = "20-63W"
        XLFM(10) = "19-69W"
        XLFM(11) = "18-75W"
        XLFM(12) = "17-81W"
        XLFM(13) = "16-87W"
        XLFM(14) = "15-93W"

        ComboBox3.Items.AddRange(XLFM)
        ' The meridian is chosen by its label text rather than by index, so IMC must be 0–14.
        ComboBox3.Text = XLFM(IMC)

        XLNS(0) = "N"
        XLNS(1) = "S"
        ComboBox4.Items.AddRange(XLNS)
        ' Index 0 is "N" and 1 is "S". The conversions read ComboBox4.Text, not IHE.
        ComboBox4.SelectedIndex = IHE

        XLARU(0) = "1A> 1-PT  2-X(Este)  3-Y(Norte)  *4-Z(Alt)  *5-Desc"
        XLARU(1) = "1B> 1-PT  2-Y(Norte) 3-X(Este)   *4-Z(Alt)  *5-Desc"
        ComboBox5.Items.AddRange(XLARU)
        ComboBox5.Text = XLARU(IARQU)

        XLSEP(0) = ", (virgula)"
        ComboBox6.Items.AddRange(XLSEP)
        ComboBox6.Text = XLSEP(ISEP)

        XLEXT(0) = "TXT"
        ComboBox7.Items.AddRange(XLEXT)
        ComboBox7.Text = XLEXT(IEXT)

        XLARG(0) = "1A> 1-PT, 2-LON  GMS, 3-LAT  GMS"
        XLARG(1) = "1B> 1-PT, 2-LAT  GMS, 3-lON  GMS"
        XLARG(2) = "2A> 1-PT, 2-LON ±DEC, 3-LAT ±DEC"
        XLARG(3) = "2B> 1-PT, 2-LAT ±DEC, 3-LON ±DEC"
        ComboBox8.Items.AddRange(XLARG)
        ComboBox8.Text = XLARG(IARQG)
        PI = 3.14159265358979
        ILX = 1
        ILY = 1
        ' XTIPO 1 and 2 are the values stored by BTSELEPT and BTINDIPT before closing. In those
        ' cases the stored UTM text replaces the sample values that the ComboBox1 handler just
        ' wrote.
        If ModuleCONVUTMGEO.XTIPO = 1 Or ModuleCONVUTMGEO.XTIPO = 2 Then
            ModuleCONVUTMGEO.ICONV = 1
            ComboBox1.SelectedIndex = ModuleCONVUTMGEO.ICONV
            TXTUTMX.Text = ModuleCONVUTMGEO.XUTMX
            TXTUTMY.Text = ModuleCONVUTMGEO.XUTMY
        End If
    End Sub
    Private Sub LE_VAR_REGX()
        ModuleCONVUTMGEO.K_MICREG = Registry.CurrentUser.OpenSubKey(ModuleCONVUTMGEO.MICREG)
        ' VXTIPO has no default. When it is absent GetValue returns Nothing, and CInt(Nothing)
        ' gives 0.
        ModuleCONVUTMGEO.XTIPO = CInt(ModuleCONVUTMGEO.K_MICREG.GetValue("VXTIPO"))

        ModuleCONVUTMGEO.XUTMX = ModuleCONVUTMGEO.K_MICREG.GetValue("VXUTMX", "123").ToString
        ModuleCONVUTMGEO.XUTMY = ModuleCONVUTMGEO.K_MICREG.GetValue("VXUTMY", "456").ToString

        ' Registry DWORDs come back as Integer and are narrowed to Short. The defaults are
        ' SIRGAS2000 (3), meridian index 6 ("45", label 23-45W), IEW 1, hemisphere 1 ("S"), and
        ' the first file layouts (0).
        IDATUM = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIDATUM", 3), Int16)
        IMC = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIMC", 6), Int16)
        IEW = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIEW", 1), Int16)
        IHE = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIHE", 1), Int16)

        IARQU = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIARQU", 0), Int16)
        ISEP = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXISEP", 0), Int16)
        IEXT = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIEXT", 0), Int16)
        IARQG = CType(ModuleCONVUTMGEO.K_MICREG.GetValue("VXIARQG", 0), Int16)
        ModuleCONVUTMGEO.K_MICREG.Close()
    End Sub

    ''' <summary>
    ''' The key is opened writable, and every field read by LE_VAR_REGX is written back under the
    ''' same value name. The next Load therefore restores the last selections.
    ''' </summary>
    Private Sub GR_VAR_REGX()
        ModuleCONVUTMGEO.K_MICREG = Registry.CurrentUser.OpenSubKey(ModuleCONVUTMGEO.MICREG, RegistryKeyPermissionCheck.ReadWriteSubTree)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXTIPO", ModuleCONVUTMGEO.XTIPO, RegistryValueKind.DWord)

        ModuleCONVUTMGEO.K_MICREG.SetValue("VXUTMX", ModuleCONVUTMGEO.XUTMX, RegistryValueKind.String)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXUTMY", ModuleCONVUTMGEO.XUTMY, RegistryValueKind.String)

        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIDATUM", IDATUM, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIMC", IMC, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIEW", IEW, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIHE", IHE, RegistryValueKind.DWord)

        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIARQU", IARQU, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXISEP", ISEP, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIEXT", IEXT, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXIARQG", IARQG, RegistryValueKind.DWord)
        ModuleCONVUTMGEO.K_MICREG.Close()
    End Sub

    ''' <summary>
    ''' The batch conversion reads each line, converts it with the single-point routines, and writes
    ''' one line per converted point to a new file beside the input. Along the way RTCONV collects a
    ''' text block for each point.
    ''' </summary>
    Private Sub CMDSELECIONA_Click(sender As System.Object, e As System.EventArgs) Handles CMDSELECIONA.Click
        Dim XARQ As String = ""
        Dim XARQSAI As String
        Dim XSEP As String = ","
        Dim XEXT As String = "TXT"
        Dim vv() As String
        Dim XFIM As String

        FLAGUG2 = True
        FLAGUG1 = False

        ' The last chosen file path is kept under CONREG. If the key does not exist it is created
        ' with an empty path, and a stored path that no longer exists is cleared so the dialog
        ' opens without it.
        ModuleCONVUTMGEO.K_CONREG = Registry.CurrentUser.OpenSubKey(ModuleCONVUTMGEO.CONREG)
        If ModuleCONVUTMGEO.K_CONREG Is Nothing Then
            ModuleCONVUTMGEO.K_CONREG = Registry.CurrentUser.CreateSubKey(ModuleCONVUTMGEO.CONREG)
            ModuleCONVUTMGEO.K_CONREG.SetValue("VXARQR", XARQ, RegistryValueKind.String)
        Else
            XARQ = ModuleCONVUTMGEO.K_CONREG.GetValue("VXARQR", "").ToString
            If Not File.Exists(XARQ) Then
                XARQ = ""
            End If
        End If
        ModuleCONVUTMGEO.K_CONREG.Close()
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.ReadOnlyChecked = True
        OpenFileDialog1.Title = "Selecione Arquivo UTM a Converter"
        OpenFileDialog1.FileName = XARQ
        OpenFileDialog1.DefaultExt = XEXT
        OpenFileDialog1.Filter = "Arquivos |*.TXT"

        ' If the dialog is cancelled, nothing is opened or written.
        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        XARQ = OpenFileDialog1.FileName

        RTCONV.Text = vbCrLf
        ' The output name drops the last four characters, assumed to be the extension, and appends
        ' "-CONV.TXT", e.g. pts.txt becomes pts-CONV.TXT.
        XARQSAI = Mid(XARQ, 1, Len(XARQ) - 4) & "-CONV.TXT"
        ' Output mode on file number 1 replaces any earlier output file of that name.
        FileOpen(1, XARQSAI, OpenMode.Output, OpenAccess.Default)
        Dim Sr As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(XARQ)
        Do
            Dim XLINHAENT As String = Sr.ReadLine()
            If XLINHAENT Is Nothing Then Exit Do

            'Reduz espaços duplos a um só
            While InStr(1, XLINHAENT, "  ", CompareMethod.Binary) > 0
                XLINHAENT = Replace(XLINHAENT, "  ", " ", 1, -1, CompareMethod.Binary)
            End While
            ' Runs of spaces were collapsed to one before this split. Fields are not trimmed, but
            ' Val skips blanks, so " 762300.5" still reads as 762300.5.
            vv = XLINHAENT.Split(New String() {","}, StringSplitOptions.None)
            ' Field 0 is the point name. A name starting with "*" makes the conversion below skip
            ' that line.
            VVPT = vv(0)
            ' A line with fewer than two commas writes nothing to the output.
            If vv.Length > 2 Then
                ' IARQU decides which of fields 1 and 2 is easting and which is northing.
                If IARQU = 0 Then
                    VVUTMX = vv(1)
                    VVUTMY = vv(2)
                End If
                If IARQU = 1 Then
                    VVUTMX = vv(2)
                    VVUTMY = vv(1)
                End If

                ' Only field 3 is carried to the output. For "P1,762300,7468000,850,Marco", XFIM
                ' is ",850" and "Marco" is dropped.
                If vv.Length > 3 Then
                    XFIM = "," & vv(3)
                Else
                    XFIM = ""
                End If

                ' Each line uses the current hemisphere text, a fixed "W" and the meridian
                ' XLMC(IMC), so every point in the file is treated as lying in the same zone.
                If ModuleCONVUTMGEO.ICONV = 1 And Mid(VVPT, 1, 1) <> "*" Then
                    VVNS = ComboBox4.Text
                    VVEW = "W"
                    VVMC = XLMC(IMC)
                    ' Each pair of calls appends another block to RTCONV, so the text box grows by
                    ' one block per converted line.
                    Call CALCULA_UTMGEO(IDATUM, Val(VVUTMY), Val(VVUTMX), Val(VVMC), VVNS, VVEW)
                    Call CALCULA_CONVERGENCIA_FATORDEESCALA(VVLATDEC, VVLONDEC, VVNS, VVEW)
                    XLARG(0) = "1A> 1-PT  2-LON ±GMS 3-LAT ±GMS"
                    XLARG(1) = "1B> 1-PT  2-LON ±DEC 3-LAT ±DEC"
                    XLARG(2) = "2A> 1-PT  2-LAT ±GMS 3-lON ±GMS"
                    XLARG(3) = "2B> 1-PT  2-LAT ±DEC 3-LON ±DEC"
                    ' IARQG 0 and 1 write longitude and latitude as GMS text with hemisphere
                    ' letters, in the two orders. IARQG 2 and 3 write signed decimal degrees.
                    If IARQG = 0 Then PrintLine(1, VVPT & "," & VVLONGMS1 & "," & VVLATGMS1 & XFIM)
                    If IARQG = 1 Then PrintLine(1, VVPT & "," & VVLATGMS1 & "," & VVLONGMS1 & XFIM)
                    ' "F8" may use a decimal comma in some cultures. Replacing it with a point
                    ' keeps the comma free as the only field separator, e.g. -42.44300000.
                    If IARQG = 2 Then PrintLine(1, VVPT & "," & VVLONDEC.ToString("F8").Replace(",", ".") & "," & VVLATDEC.ToString("F8").Replace(",", ".") & XFIM)
                    If IARQG = 3 Then PrintLine(1, VVPT & "," & VVLATDEC.ToString("F8").Replace(",", ".") & "," & VVLONDEC.ToString("F8").Replace(",", ".") & XFIM)
                End If
            End If
        Loop
        ' The first message appears before the reader and the output file are closed. The path is
        ' saved to the registry only after both are closed.
        MsgBox("Arquivo com Coordenadas UTM convertida para GEO com sucesso!")
        Sr.Close()
        FileClose(1)
        MsgBox("Arquivo " & XARQSAI & "criado com sucesso!")

        ' This remembers the chosen input file so the next dialog starts on it.
        ModuleCONVUTMGEO.K_CONREG = Registry.CurrentUser.OpenSubKey(ModuleCONVUTMGEO.CONREG, RegistryKeyPermissionCheck.ReadWriteSubTree)
        ModuleCONVUTMGEO.K_CONREG.SetValue("VXARQR", XARQ, RegistryValueKind.String)
        ModuleCONVUTMGEO.K_CONREG.Close()
    End Sub
    ''' <summary>
    ''' This also runs during Load when ComboBox1 gets its first selection.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        RTCONV.Text = ""
        ModuleCONVUTMGEO.ICONV = ComboBox1.SelectedIndex
        If ModuleCONVUTMGEO.ICONV = 1 Then
            ' These are sample coordinates shown when UTM-to-geographic is selected.
            TXTUTMX.Text = "762300.000"
            TXTUTMY.Text = "7468000.000"
            TXTUTMX.Focus()
        End If

        If ModuleCONVUTMGEO.ICONV = 0 Then
            ' This form is hidden and the geographic-to-UTM form is shown as a modal dialog of the
            ' host application. This handler does not show this form again after that dialog
            ' returns.
            Me.Hide()
            Dim FORMCONVGE_UTM As New FormCONVGEOUTM
            Bricscad.ApplicationServices.Application.ShowModalDialog(FORMCONVGE_UTM)
        End If
    End Sub

    ''' <summary>
    ''' This converts the single point in the text boxes and shows the results in RTCONV. FLAGUG1
    ''' makes CALCULA_UTMGEO separate longitude and latitude with a blank line instead of printing a
    ''' point name.
    ''' </summary>
    Private Sub CMDCALCULA_Click(sender As System.Object, e As System.EventArgs) Handles CMDCALCULA.Click
        ' CONVERTER COORDENADA UTM PARA GEOGRAFICA
        If ModuleCONVUTMGEO.ICONV = 1 Then
            FLAGUG1 = True
            FLAGUG2 = False

            VVNS = ComboBox4.Text
            VVEW = "W"
            ' A meridian must be selected here. A SelectedIndex of -1 would index outside XLMC.
            IMC = ComboBox3.SelectedIndex
            VVMC = XLMC(IMC)
            ' The text is read with Val, which uses a decimal point and stops at the first
            ' character it cannot parse, so "762300,5" reads as 762300.
            VVUTMX = TXTUTMX.Text
            VVUTMY = TXTUTMY.Text

            RTCONV.Text = vbCrLf
            Call CALCULA_UTMGEO(IDATUM, Val(VVUTMY), Val(VVUTMX), Val(VVMC), VVNS, VVEW)
            Call CALCULA_CONVERGENCIA_FATORDEESCALA(VVLATDEC, VVLONDEC, VVNS, VVEW)
            MsgBox("Coordenada UTM convertida para GEO com sucesso!")
        End If
    End Sub
    ''' <summary>
    ''' This runs the inverse Krüger series from UTM to latitude and longitude. It stores the
    ''' decimal and GMS results in the VV* fields and appends longitude and latitude lines to
    ''' RTCONV. XMC arrives as whole degrees, e.g. Val("45") gives 45.
    ''' </summary>
    Private Sub CALCULA_UTMGEO(XIDATUM As Integer, XUTMN As Double, XUTME As Double, XMC As Integer, XNS As String, XEW As String)
        Dim XLNTM As Double
        Dim XLETM As Double
        Dim SINALTM As Integer
        Dim XHEMIS As Integer
        Dim SEMIEIXOMAIOR As Double
        Dim SEMIEIXOMENOR As Double
        Dim EXCENTRICIDADE As Double
        Dim K0 As Double
        Dim E0 As Double
        Dim XN As Double
        Dim RAIORETIFICANTE As Double
        Dim ALFA1 As Double
        Dim ALFA2 As Double
        Dim ALFA3 As Double
        Dim ALFA4 As Double
        Dim ALFA5 As Double
        Dim ALFA6 As Double
        Dim ALFA7 As Double
        Dim XKSIITM As Double
        Dim XETATM As Double
        Dim XKSII As Double
        Dim XETA As Double
        Dim XTAO As Double
        Dim XDLONRAD As Double
        Dim XTAO1 As Double
        Dim XEETA As Double
        Dim XFIN As Double
        Dim XFIN1 As Double
        Dim XTAO2 As Double
        Dim XEETA1 As Double
        Dim XFIN2 As Double
        Dim XFIN3 As Double
        Dim XTAO3 As Double
        Dim XFIN4 As Double
        Dim XFIN5 As Double
        Dim XTAO4 As Double
        Dim XFIN6 As Double
        Dim XFIN7 As Double
        Dim XTAO5 As Double
        Dim XFIN8 As Double
        Dim XFIN9 As Double
        Dim XTAO6 As Double
        Dim XFIN10 As Double
        Dim XFIN11 As Double
        Dim XTAO7 As Double
        Dim XFIN12 As Double
        Dim XFIN13 As Double
        Dim XTAO8 As Double
        Dim XDLONDEG As Double
        Dim XLATDEG1 As Double
        Dim XLATDEG2 As Double
        Dim XLATDEG3 As Double
        Dim XLATDEG4 As Double
        Dim XLATDEG5 As Double
        Dim XLATDEG6 As Double
        Dim XLATDEG7 As Double
        Dim XLATABS As Double
        Dim XLATDEC As Double
        Dim XLONGDEG As Double
        Dim IGRAULAT As Integer
        Dim IMINLAT As Integer
        Dim XSEGLAT As Double
        Dim IGRAULON As Integer
        Dim IMINLON As Integer
        Dim XSEGLON As Double
        Dim XLATGMS1 As String
        Dim XLONGMS1 As String
        Dim XANGDEG As Double
        Dim XGRAU As String
        Dim XMIN As String
        Dim XSEG As String

        'UTM CASO W
        XLETM = XUTME 'Abscissa
        XLNTM = XUTMN 'Ordenada

        ' SINAL DO MERIDIANO CENTRAL
        SINALTM = XMC
        If XEW = "W" Then SINALTM = SINALTM * -1
        If XEW = "E" Then SINALTM = SINALTM
        ' A hemisphere text other than "N" or "S" leaves XHEMIS at 0. The northing and sign steps
        ' below then treat the point as southern.
        If XNS = "N" Then XHEMIS = 1 '// HEMISFÉRIO NORTE
        If XNS = "S" Then XHEMIS = -1 '// HEMISFÉRIO SUL

        ' ELIPSOIDE E DATUM
        ' 0 SAD-69
        ' 1 CÓRREGO ALEGRE
        ' 2 WGS-84
        ' 3 SIRGAS2000
        ' CONSTANTES GEODESICAS
        If XIDATUM = 0 Then
            SEMIEIXOMAIOR = 6378160 'SEMI-EIXO MAIOR
            SEMIEIXOMENOR = 6356774.71919531 'SEMI-EIXO MENOR
        End If

        If XIDATUM = 1 Then
            SEMIEIXOMAIOR = 6378388 'SEMI-EIXO MAIOR
            SEMIEIXOMENOR = 6356911.94612795 'SEMI-EIXO MENOR
        End If

        If XIDATUM = 2 Then
            SEMIEIXOMAIOR = 6378137 'SEMI-EIXO MAIOR
            SEMIEIXOMENOR = 6356752.31424518 'SEMI-EIXO MENOR 'WGS84
        End If

        If XIDATUM = 3 Then
            SEMIEIXOMAIOR = 6378137 'SEMI-EIXO MAIOR
            SEMIEIXOMENOR = 6356752.31414036 'SEMI-EIXO MENOR  SIRGAS2000
        End If

        ' EXCENTRICIDADE
        EXCENTRICIDADE = Math.Sqrt(1 - (SEMIEIXOMENOR / SEMIEIXOMAIOR) ^ 2)
        ' ESCALA DA PROJECAO
        K0 = 0.9996
        ' K0 is the UTM central scale factor and E0 is the false easting in metres.
        E0 = 500000

        ' XN is the third flattening (a−b)/(a+b), about 0.0016792 for WGS-84. RAIORETIFICANTE is
        ' the rectifying radius, about 6367449.15 m for the same axes. Every later scale depends on
        ' these two values.
        XN = (SEMIEIXOMAIOR - SEMIEIXOMENOR) / (SEMIEIXOMAIOR + SEMIEIXOMENOR)
        RAIORETIFICANTE = SEMIEIXOMAIOR / (1 + XN) * (1 + XN ^ 2 / 4 + XN ^ 4 / 64 + XN ^ 6 / 256 + 25 * XN ^ 8 / 16384 + 49 * XN ^ 10 / 65536)

        'ALFAS E FUNCOES PARA O CALCULO
        ALFA1 = 0.5 * XN - 0.6666666666666666 * XN ^ 2 + 0.3854166666666667 * XN ^ 3 - 0.002777777777777778 * XN ^ 4 - 0.158203125 * XN ^ 5 + 0.15905919312169312 * XN ^ 6 - 0.13967600343088624 * XN ^ 7 + 0.11728137696050643 * XN ^ 8 - 0.07564682993845204 * XN ^ 9 + 0.031220110524583594 * XN ^ 10

        ' ALFA1 above and ALFA2 to ALFA7 are series coefficients in powers of XN for the inverse
        ' step from (ξ′, η′) to (ξ, η). ALFA1 is about XN/2, roughly 0.000838 for WGS-84. Each
        ' later coefficient starts one power of XN higher, so their effect shrinks quickly.
        ALFA2 = 0.020833333333333332 * XN ^ 2 + 0.06666666666666667 * XN ^ 3 - 0.3034722222222222 * XN ^ 4 + 0.4380952380952381 * XN ^ 5 - 0.2890188388723545 * XN ^ 6 + 0.04285796957671958 * XN ^ 7 + 0.07104472954787625 * XN ^ 8 - 0.0825257127682723 * XN ^ 9 + 0.10655334542825998 * XN ^ 10

        ALFA3 = 0.035416666666666666 * XN ^ 3 - 0.04404761904761905 * XN ^ 4 - 0.046651785714285715 * XN ^ 5 + 0.06138668430335097 * XN ^ 6 + 0.15952069210207231 * XN ^ 7 - 0.3639893916847042 * XN ^ 8 + 0.26628241074442655 * XN ^ 9 - 0.04074740799829801 * XN ^ 10

        ALFA4 = 0.02726314484126984 * XN ^ 4 - 0.021825396825396824 * XN ^ 5 - 0.11439745921516754 * XN ^ 6 + 0.1869933461600128 * XN ^ 7 + 0.042295589017865495 * XN ^ 8 - 0.24099671496199274 * XN ^ 9 - 0.017036401873367607 * XN ^ 10

        ALFA5 = 0.02841641865079365 * XN ^ 5 - 0.027268468414301746 * XN ^ 6 - 0.1253518412047058 * XN ^ 7 + 0.1838313515830877 * XN ^ 8 + 0.20204924280973116 * XN ^ 9 - 0.5153270518502853 * XN ^ 10

        ALFA6 = 0.03233083094085698 * XN ^ 6 - 0.031533210231126894 * XN ^ 7 - 0.17070029912733595 * XN ^ 8 + 0.2501531511367821 * XN ^ 9 + 0.3279611048084538 * XN ^ 10
        ALFA7 = 0.03973552796306703 * XN ^ 7 - 0.03993272440972094 * XN ^ 8 - 0.23917275861375797 * XN ^ 9 + 0.34215442318796035 * XN ^ 10

        ' The northern hemisphere uses the northing directly. The southern hemisphere first
        ' removes the 10,000,000 m false northing, so ξ′ stays positive. For the sample 7468000 S
        ' this gives (10000000 − 7468000) / (0.9996 · 6367449) ≈ 0.3978.
        If XHEMIS = 1 Then
            XKSIITM = XLNTM / (K0 * RAIORETIFICANTE)
        Else
            XKSIITM = (10000000.0 - XLNTM) / (K0 * RAIORETIFICANTE)
        End If
        ' The same scaling applies to the easting offset, e.g. (762300 − 500000) / 6364903 ≈
        ' 0.04121.
        XETATM = (XLETM - E0) / (K0 * RAIORETIFICANTE)
        ' CALCULO DA LATITUDE
        XKSII = XKSIITM - (ALFA1 * Math.Sin(2 * XKSIITM) * Math.Cosh(2 * XETATM) + ALFA2 * Math.Sin(4 * XKSIITM) * Math.Cosh(4 * XETATM) + ALFA3 * Math.Sin(6 * XKSIITM) * Math.Cosh(6 * XETATM) + ALFA4 * Math.Sin(8 * XKSIITM) * Math.Cosh(8 * XETATM) + ALFA5 * Math.Sin(10 * XKSIITM) * Math.Cosh(10 * XETATM) + ALFA6 * Math.Sin(12 * XKSIITM) * Math.Cosh(12 * XETATM) + ALFA7 * Math.Sin(14 * XKSIITM) * Math.Cosh(14 * XETATM))
        ' The two sums remove the ALFA harmonics from ξ′ and η′, leaving ξ and η on the conformal
        ' sphere. ξ feeds the latitude and η feeds the longitude offset.
        XETA = XETATM - (ALFA1 * Math.Cos(2 * XKSIITM) * Math.Sinh(2 * XETATM) + ALFA2 * Math.Cos(4 * XKSIITM) * Math.Sinh(4 * XETATM) + ALFA3 * Math.Cos(6 * XKSIITM) * Math.Sinh(6 * XETATM) + ALFA4 * Math.Cos(8 * XKSIITM) * Math.Sinh(8 * XETATM) + ALFA5 * Math.Cos(10 * XKSIITM) * Math.Sinh(10 * XETATM) + ALFA6 * Math.Cos(12 * XKSIITM) * Math.Sinh(12 * XETATM) + ALFA7 * Math.Cos(14 * XKSIITM) * Math.Sinh(14 * XETATM))

        ' XTAO is the tangent of the conformal latitude, taken from the corrected ξ and η. XDLONRAD
        ' is the longitude offset from the central meridian, in radians.
        XTAO = Math.Sin(XKSII) / Math.Sqrt((Math.Sinh(XETA) ^ 2 + Math.Cos(XKSII) ^ 2))
        XDLONRAD = Math.Atan(Math.Sinh(XETA) / Math.Cos(XKSII))
        XTAO1 = XTAO
        ' Seven fixed Newton steps turn the conformal tangent into tan(latitude). There is no
        ' convergence test, and only XTAO8 (XLATDEG7) reaches the result. XLATDEG1 to XLATDEG6
        ' only record the steps.
        XEETA = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO1 / Math.Sqrt(1 + XTAO1 ^ 2)))
        XFIN = XTAO1 * Math.Sqrt(1 + (XEETA ^ 2)) - XEETA * Math.Sqrt(1 + XTAO1 ^ 2) - XTAO
        XFIN1 = ((Math.Sqrt((1 + XEETA ^ 2) * (1 + XTAO1 ^ 2)) - XEETA * XTAO1) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO1 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO1 ^ 2)
        XTAO2 = XTAO1 - (XFIN / XFIN1) '// PRIMEIRA ITERACAO
        XEETA1 = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO2 / Math.Sqrt(1 + XTAO2 ^ 2)))
        XFIN2 = XTAO2 * Math.Sqrt(1 + XEETA1 ^ 2) - XEETA1 * Math.Sqrt(1 + XTAO2 ^ 2) - XTAO
        XFIN3 = ((Math.Sqrt((1 + XEETA1 ^ 2) * (1 + XTAO2 ^ 2)) - XEETA1 * XTAO2) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO2 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO2 ^ 2)
        XTAO3 = XTAO2 - (XFIN2 / XFIN3) '// SEGUNDA ITERACAO
        XEETA1 = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO3 / Math.Sqrt(1 + XTAO3 ^ 2)))
        XFIN4 = XTAO3 * Math.Sqrt(1 + XEETA1 ^ 2) - XEETA1 * Math.Sqrt(1 + XTAO3 ^ 2) - XTAO
        XFIN5 = ((Math.Sqrt((1 + XEETA1 ^ 2) * (1 + XTAO3 ^ 2)) - XEETA1 * XTAO3) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO3 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO3 ^ 2)
        XTAO4 = XTAO3 - (XFIN4 / XFIN5)
        XEETA1 = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO4 / Math.Sqrt(1 + XTAO4 ^ 2)))
        XFIN6 = XTAO4 * Math.Sqrt(1 + XEETA1 ^ 2) - XEETA1 * Math.Sqrt(1 + XTAO4 ^ 2) - XTAO
        XFIN7 = ((Math.Sqrt((1 + XEETA1 ^ 2) * (1 + XTAO4 ^ 2)) - XEETA1 * XTAO4) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO4 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO4 ^ 2)
        XTAO5 = XTAO4 - (XFIN6 / XFIN7)
        XEETA1 = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO5 / Math.Sqrt(1 + XTAO5 ^ 2)))
        XFIN8 = XTAO5 * Math.Sqrt(1 + XEETA1 ^ 2) - XEETA1 * Math.Sqrt(1 + XTAO5 ^ 2) - XTAO
        XFIN9 = ((Math.Sqrt((1 + XEETA1 ^ 2) * (1 + XTAO5 ^ 2)) - XEETA1 * XTAO5) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO5 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO5 ^ 2)
        XTAO6 = XTAO5 - (XFIN8 / XFIN9)
        XEETA1 = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO6 / Math.Sqrt(1 + XTAO6 ^ 2)))
        XFIN10 = XTAO6 * Math.Sqrt(1 + XEETA1 ^ 2) - XEETA1 * Math.Sqrt(1 + XTAO6 ^ 2) - XTAO
        XFIN11 = ((Math.Sqrt((1 + XEETA1 ^ 2) * (1 + XTAO6 ^ 2)) - XEETA1 * XTAO6) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO6 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO6 ^ 2)
        XTAO7 = XTAO6 - (XFIN10 / XFIN11)
        XEETA1 = Math.Sinh(EXCENTRICIDADE * ATanH(EXCENTRICIDADE * XTAO7 / Math.Sqrt(1 + XTAO7 ^ 2)))
        XFIN12 = XTAO7 * Math.Sqrt(1 + XEETA1 ^ 2) - XEETA1 * Math.Sqrt(1 + XTAO7 ^ 2) - XTAO
        XFIN13 = ((Math.Sqrt((1 + XEETA1 ^ 2) * (1 + XTAO7 ^ 2)) - XEETA1 * XTAO7) * (1 - EXCENTRICIDADE ^ 2) * Math.Sqrt(1 + XTAO7 ^ 2)) / (1 + (1 - EXCENTRICIDADE ^ 2) * XTAO7 ^ 2)
        XTAO8 = XTAO7 - (XFIN12 / XFIN13)

        ' All seven iterates are converted to degrees, but only XLATDEG7 is used below.
        XDLONDEG = XDLONRAD * 180 / PI
        XLATDEG1 = Math.Atan(XTAO2) * 180 / PI
        XLATDEG2 = Math.Atan(XTAO3) * 180 / PI
        XLATDEG3 = Math.Atan(XTAO4) * 180 / PI
        XLATDEG4 = Math.Atan(XTAO5) * 180 / PI
        XLATDEG5 = Math.Atan(XTAO6) * 180 / PI
        XLATDEG6 = Math.Atan(XTAO7) * 180 / PI
        XLATDEG7 = Math.Atan(XTAO8) * 180 / PI

        ' The series works with a positive latitude, and the sign comes only from the hemisphere,
        ' so a southern point gives a negative XLATDEC.
        XLATABS = Math.Abs(XLATDEG7)
        'SINAL DA LATITUDE CONFORME O HEMISFERIO (NS)
        If XHEMIS = 1 Then
            XLATDEC = XLATABS
        Else
            XLATDEC = XLATABS * -1
        End If

        ' For the sample point with meridian 45 W, the offset is about +2.56°, so the longitude is
        ' about -42.44°.
        XLONGDEG = SINALTM + XDLONDEG
        '' //GRAUS MINUTOS E SEGUNDOS
        IGRAULAT = CInt(Fix(Math.Abs(XLATDEC))) * Math.Sign(XLATDEC)
        IMINLAT = CInt(Fix(Math.Abs(60 * (XLATDEC - IGRAULAT))))
        XSEGLAT = 3600 * (Math.Abs(XLATDEC - IGRAULAT) - IMINLAT / 60)
        XLATGMS1 = CStr(IGRAULAT) & "°" & CStr(IMINLAT) & "'" & XSEGLAT.ToString("F5") & """"
        IGRAULON = CInt(Fix(XLONGDEG)) * Math.Sign(XLATDEG7)
        IMINLON = CInt(Fix(Math.Abs(60 * (XLONGDEG - IGRAULON))))
        XSEGLON = 3600 * (Math.Abs(XLONGDEG - IGRAULON) - IMINLON / 60)
        XLONGMS1 = CStr(IGRAULON) & "°" & CStr(IMINLON) & "'" & XSEGLON.ToString("F5") & """"

        ' The flag stays set only while the result strings and RTCONV lines are built.
        FLAGCALCULA = True

        ' Degrees, minutes and seconds are taken from truncated parts and shown without sign, e.g.
        ' -42.44 gives 42, 26 and "24.000". The sign is carried by the hemisphere letter or by the
        ' "-" in the GMS2 form.
        XANGDEG = XLONGDEG
        XGRAU = Math.Abs(Fix(XANGDEG))
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs(((XANGDEG - Fix(XANGDEG)) * 60 - Fix((XANGDEG - Fix(XANGDEG)) * 60)) * 60), "00.000")

        VVLONDEC = XANGDEG
        VVLONGMS1 = XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & (VVEW)

        If VVEW = "W" Then VVLONGMS2 = "-" & XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & " "
        If VVEW = "E" Then VVLONGMS2 = XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & " "

        ' In file mode each block starts with the point name.
        If FLAGUG2 = True Then RTCONV.Text = RTCONV.Text & "PT............  = " & VVPT & vbCrLf
        RTCONV.Text = RTCONV.Text & "UTM X ......  = " & VVUTMX & vbCrLf
        RTCONV.Text = RTCONV.Text & "LONGITUDE = " & VVLONGMS1 & vbCrLf
        RTCONV.Text = RTCONV.Text & "................  = " & VVLONDEC.ToString("F8").Replace(",", ".") & vbCrLf

        ' LATITUDE
        XANGDEG = XLATDEC
        ' Latitude is formatted the same way as longitude, and VVLATDEC keeps the signed value,
        ' e.g. about -22.88 for the sample point.
        XGRAU = Math.Abs(Fix(XANGDEG))
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs(((XANGDEG - Fix(XANGDEG)) * 60 - Fix((XANGDEG - Fix(XANGDEG)) * 60)) * 60), "00.000")

        VVLATDEC = XANGDEG
        VVLATGMS1 = XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & (VVNS)
        If VVNS = "S" Then VVLATGMS2 = "-" & XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & " "
        If VVNS = "N" Then VVLATGMS2 = XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & " "
        ' In single-point mode a blank line separates the longitude part from the latitude part.
        If FLAGUG1 = True Then RTCONV.Text = RTCONV.Text & vbCrLf
        RTCONV.Text = RTCONV.Text & "UTM Y ...... = " & VVUTMY & vbCrLf
        RTCONV.Text = RTCONV.Text & "LATITUDE.. = " & VVLATGMS1 & vbCrLf
        RTCONV.Text = RTCONV.Text & "................ = " & VVLATDEC.ToString("F8").Replace(",", ".") & vbCrLf

        FLAGCALCULA = False
    End Sub
    ''' <summary>
    ''' This computes the zone meridian from the given longitude, then the scale factor and the
    ''' meridian convergence. It appends both to RTCONV and keeps them as text in VVCM and VVFE. The
    ''' meridian here comes from the longitude itself, not from ComboBox3.
    ''' </summary>
    Private Sub CALCULA_CONVERGENCIA_FATORDEESCALA(XXLATDEC As Double, XXLONDEC As Double, XXNS As String, XXEW As String)
        Dim XFHGMS1 As String
        Dim XFMGMS1 As String
        Dim XFSGMS1 As String
        Dim XFDGMS1 As String
        Dim XFHGMS2 As String
        Dim XFMGMS2 As String
        Dim XFSGMS2 As String
        Dim XFDGMS2 As String
        Dim XLATGMS As Double
        Dim XLONGMS As Double
        Dim XLARGDEC As Double
        Dim XLONGDEC As Double
        Dim MC As Integer
        Dim FUSO As Integer
        Dim FE As Double
        Dim XSINLAT As Double
        Dim XVALLAT As Double
        Dim XGLAT As Double
        Dim XRESLAT As Double
        Dim XMLAT As Double
        Dim XSLAT As Double
        Dim XSINLON As Double
        Dim XVALLON As Double
        Dim XGLON As Double
        Dim XRESLON As Double
        Dim XMLON As Double
        Dim XSLON As Double
        Dim CM As Double
        Dim SINALCM As String
        Dim XANGDEG As Double
        Dim XGRAU As String
        Dim XMIN As String
        Dim XSEG As String

        'LATITUDE EM GRAUS, MINUTOS E SEGUNDOS
        XANGDEG = XXLATDEC
        ' The latitude is split into unsigned degrees, minutes and seconds with five decimals, so
        ' it can be packed into one number below.
        XGRAU = Math.Abs(Fix(XANGDEG))
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs(((XANGDEG - Fix(XANGDEG)) * 60 - Fix((XANGDEG - Fix(XANGDEG)) * 60)) * 60), "00.00000")
        XFHGMS1 = XGRAU
        XFMGMS1 = XMIN.PadLeft(2, "0"c)
        XFSGMS1 = Fix(Val(XSEG)).ToString.PadLeft(2, "0"c)
        XFDGMS1 = Val(XSEG).ToString
        ' The fraction of the seconds becomes five digits, e.g. 7.25 seconds gives "07" and
        ' "25000".
        XFDGMS1 = Fix((Val(XFDGMS1) - Fix(Val(XFSGMS1))) * 100000).ToString.PadLeft(5, "0"c)

        'LONGITUDE EM GRAUS, MINUTOS E SEGUNDOS
        XANGDEG = XXLONDEC
        XGRAU = Math.Abs(Fix(XANGDEG))
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs(((XANGDEG - Fix(XANGDEG)) * 60 - Fix((XANGDEG - Fix(XANGDEG)) * 60)) * 60), "00.00000")
        XFHGMS2 = XGRAU
        XFMGMS2 = XMIN.PadLeft(2, "0"c)
        XFSGMS2 = Fix(Val(XSEG)).ToString.PadLeft(2, "0"c)
        XFDGMS2 = Val(XSEG).ToString
        XFDGMS2 = Fix((Val(XFDGMS2) - Fix(Val(XFSGMS2))) * 100000).ToString.PadLeft(5, "0"c)

        ' The parts are joined into a DDD.MMSSsssss number, e.g. degrees 22, minutes 5 and seconds
        ' 7.25 give "22.050725000", which Val reads as 22.050725.
        XLATGMS = Val(XFHGMS1 & "." & XFMGMS1 & XFSGMS1 & XFDGMS1)
        XLONGMS = Val(XFHGMS2 & "." & XFMGMS2 & XFSGMS2 & XFDGMS2)
        ' The sign is restored from the hemisphere letters, not from the incoming decimal values.
        If XXEW = "W" Then XLONGMS = XLONGMS * -1
        If XXEW = "E" Then XLONGMS = XLONGMS
        If XXNS = "N" Then XLATGMS = XLATGMS
        If XXNS = "S" Then XLATGMS = XLATGMS * -1

        'GRAUS MINUTOS E SEGUNDOS PARA DECIMAL
        XSINLAT = Math.Sign(XLATGMS)
        ' The packed value is unpacked again. The integer part gives degrees, the next two
        ' decimals give minutes, and the remaining digits, scaled by 100, give seconds. The sign
        ' is then reapplied.
        XVALLAT = XLATGMS * XSINLAT
        XGLAT = Int(XVALLAT)
        XRESLAT = (XVALLAT - XGLAT) * 100
        XMLAT = Int(XRESLAT)
        XSLAT = (XRESLAT - XMLAT) * 100
        XSINLON = Math.Sign(XLONGMS)
        XVALLON = XLONGMS * XSINLON
        XGLON = Int(XVALLON)
        XRESLON = (XVALLON - XGLON) * 100
        XMLON = Int(XRESLON)
        XSLON = (XRESLON - XMLON) * 100
        XLARGDEC = (XGLAT + XMLAT / 60 + XSLAT / 3600) * XSINLAT
        XLONGDEC = (XGLON + XMLON / 60 + XSLON / 3600) * XSINLON

        ' Int rounds toward minus infinity, so -42.44 / 6 ≈ -7.07 becomes -8, and MC = -48 + 3 =
        ' -45. For latitude -22.88 and longitude -42.44, FE is 0.9996 / √(1 − (0.9213 · 0.0446)²)
        ' ≈ 1.00045.
        MC = CInt(Int(XLONGDEC / 6) * 6 + 3)
        FUSO = CInt(Fix(MC / 6) + 31)
        ' The scale factor is 0.9996 / sqrt(1 − (cos φ · sin Δλ)²), where Δλ is measured from
        ' MC. It equals 0.9996 when Δλ is 0.
        FE = 0.9996 / Math.Sqrt(1 - (Math.Cos(RADIANOS(XLARGDEC)) * Math.Sin(RADIANOS(XLONGDEC - MC))) ^ 2)

        'CALCULO DA CONVERGENCIA MERIDIANA "CM"
        CM = (XLONGDEC - MC) * Math.Sin(RADIANOS(XLARGDEC))

        ' CM is the longitude offset in degrees times sin(latitude). For an offset of +2.56° at
        ' -22.88° it is about -0.99°, so SINALCM is "-".
        If CM < 0 Then
            SINALCM = "-"
        Else
            SINALCM = "+"
        End If
        XANGDEG = CM

        ' The magnitude is split into degrees, minutes and seconds in the same way as in
        ' CALCULA_UTMGEO. The sign is prefixed from SINALCM.
        XGRAU = Math.Abs(Fix(XANGDEG))
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs(((XANGDEG - Fix(XANGDEG)) * 60 - Fix((XANGDEG - Fix(XANGDEG)) * 60)) * 60), "00.000")
        VVCM = SINALCM & XGRAU & "°" & XMIN & "'" & XSEG & Chr(34) & " "

        RTCONV.Text = RTCONV.Text & "Convergência Meridiana = " & VVCM & vbCrLf

        ' The scale factor is shown with eight decimals, e.g. about 1.00044500.
        VVFE = Format(FE, "#0.00000000")
        RTCONV.Text = RTCONV.Text & "Fator de Escala K = " & VVFE & vbCrLf

        RTCONV.Text = RTCONV.Text & vbCrLf
    End Sub

    ''' <summary>
    ''' XTIPO 0 records that the form was closed with this button. The next Load then keeps the
    ''' sample UTM values instead of the stored ones.
    ''' </summary>
    Private Sub CMDSAIR_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles CMDSAIR.Click
        ModuleCONVUTMGEO.XTIPO = 0
        Call GR_VAR_REGX()
        Me.Close()
    End Sub

    Private Sub TXTUTMX_BeforeUpdate(Cancel As Boolean)
        ' Val then "0.000" normalises the text, e.g. "762300" becomes "762300.000".
        TXTUTMX.Text = Format(Val(TXTUTMX.Text), "0.000")

    End Sub

    Private Sub TXTUTMY_BeforeUpdate(Cancel As Boolean)
        TXTUTMY.Text = Format(Val(TXTUTMY.Text), "0.000")
    End Sub

    Private Sub BTSELEPT_Click(sender As System.Object, e As System.EventArgs) Handles BTSELEPT.Click
        ' XTIPO 1 is saved together with all the other settings before closing, so the next Load
        ' restores the stored UTM X and Y.
        ModuleCONVUTMGEO.XTIPO = 1
        Call GR_VAR_REGX()
        Me.Close()
    End Sub

    Private Sub BTINDIPT_Click(sender As System.Object, e As System.EventArgs) Handles BTINDIPT.Click
        ' XTIPO 2 is saved here; Load treats it the same way as 1.
        ModuleCONVUTMGEO.XTIPO = 2
        Call GR_VAR_REGX()
        Me.Close()
    End Sub
    ''' <summary>
    ''' This multiplies by 180/π, with π taken as 4·atan(1), e.g. π gives 180.
    ''' </summary>
    Private Function GRAUS(ByRef ANGR As Double) As Double
        GRAUS = (ANGR * (180 / (4 * Math.Atan(1))))
    End Function

    ''' <summary>
    ''' This multiplies by π/180, e.g. 180 gives π.
    ''' </summary>
    Private Function RADIANOS(ByRef ANGG As Double) As Double
        RADIANOS = (ANGG * (4 * Math.Atan(1) / 180))   'ESTA FUNCAO RETORNA UM VALOR EM RADIANOS
    End Function

    ''' <summary>
    ''' This packs decimal degrees into G.MMSS form with the sign kept, e.g. -22.5 gives -22.30. The
    ''' intermediate values are rounded to 9 and 7 decimals.
    ''' </summary>
    Public Function DEGGMS(AngDeg As Double) As Double
        Dim G As Double, M As Double, S As Double
        Dim i As Integer
        i = Math.Sign(AngDeg)
        AngDeg = AngDeg * i
        PI = 4 * Math.Atan(1)
        S = Math.Round(AngDeg, 9)
        G = Fix(S)
        S = Math.Round((S - G) * 60, 7)
        ' These checks carry an overflow into the next unit, so rounding never leaves 60 minutes
        ' or 60 seconds.
        If S >= 60 Then S = S - 60
        M = Fix(S)
        If M >= 60 Then M = M - 60 : G = G + 1
        S = (S - M) * 60
        ' Seconds that round to 60 at five decimals roll over into one more minute, and that
        ' minute can roll over into one more degree.
        If Math.Round(S, 5) >= 60 Then
            S = 60 - Math.Round(S, 5)
            M = M + 1
            If M >= 60 Then M = M - 60 : G = G + 1
        End If
        ' Minutes go into the first two decimals and seconds into the next ones, e.g. 22° 30' 0"
        ' gives 22.30.
        DEGGMS = (G + M / 100 + S / 10000) * i
    End Function

    ''' <summary>
    ''' This is the inverse of DEGGMS. For example, 22.3 gives 30 minutes and about 0 seconds, which
    ''' is 22.5 to within rounding.
    ''' </summary>
    Public Function GMSDEG(AngGMS As Double) As Double
        Dim G As Double, M As Double, S As Double, i As Integer, f As Double
        PI = 4 * Math.Atan(1)
        i = Math.Sign(AngGMS)
        AngGMS = AngGMS * i
        f = AngGMS
        G = Fix(f)
        ' Rounding to 14 decimals removes binary noise from the minute digits before Fix takes
        ' them.
        f = Math.Round((f - G) * 100, 14)
        M = Fix(f)
        S = (f - M) * 100
        GMSDEG = (G + M / 60 + S / 3600) * i
    End Function

    ''' <summary>
    ''' This equals ½·ln((1+value)/(1−value)). For example, 0.5 gives about
    ''' 0.5493.
    ''' </summary>
    Public Function ATanH(value As Double) As Double
        ' The input must lie strictly between -1 and 1. At exactly 1 the division is 2/0 and the
        ' result is infinity. In CALCULA_UTMGEO the argument is the eccentricity times a sine-like
        ' factor, so it stays below 1.
        ATanH = Math.Log((1 + value) / (1 - value)) / 2
    End Function
    Public Function ASinH(value As Double) As Double
        ' This is ln(x + √(x² + 1)), e.g. 0 gives 0 and 1 gives about 0.8814.
        ASinH = Math.Log(value + Math.Sqrt(value * value + 1))
    End Function

    Private Sub ComboBox2_TextChanged(eventSender As System.Object, eventArgs As System.EventArgs) Handles ComboBox2.TextChanged
        ' This handler listens to TextChanged, not SelectedIndexChanged. Text that matches no item
        ' gives -1, which CALCULA_UTMGEO treats as having no datum.
        IDATUM = ComboBox2.SelectedIndex
    End Sub
    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        ' The meridian index is also read again directly by CMDCALCULA_Click.
        IMC = ComboBox3.SelectedIndex
    End Sub
    Private Sub ComboBox4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox4.SelectedIndexChanged
        IHE = ComboBox4.SelectedIndex
    End Sub
    Private Sub ComboBox5_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox5.SelectedIndexChanged
        ' Each remaining handler copies its index into the field that GR_VAR_REGX saves and the
        ' file loop reads.
        IARQU = ComboBox5.SelectedIndex
    End Sub
    Private Sub ComboBox6_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox6.SelectedIndexChanged
        ISEP = ComboBox6.SelectedIndex
    End Sub
    Private Sub ComboBox7_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox7.SelectedIndexChanged
        IEXT = ComboBox7.SelectedIndex
    End Sub
    Private Sub ComboBox8_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox8.SelectedIndexChanged
        IARQG = ComboBox8.SelectedIndex
    End Sub
End Class
