''' <summary>
''' Converts coordinates between geographic form (degrees, minutes and seconds with hemisphere
''' letters) and UTM easting and northing on one of four ellipsoids, filling the input boxes with
''' the result and writing a text report into RTCONV. CMDCALCULA_Click picks the path from ICONV:
''' direction 0 runs CALCULA_GEOUTM, and direction 1 runs CALCULA_UTMGEO and then
''' CALCULA_CONVERGENCIA_FATORDEESCALA, which must come second because it reads VVLATDEC and
''' VVLONDEC left by the first. Both directions use power series in n = (a - b) / (a + b), and the
''' inverse direction adds a fixed count of Newton steps for latitude. FLAGCALCULA is raised while
''' results are written into the UTM boxes so that their TextChanged handlers do not blank the
''' geographic fields. XTIPO, XUTMX and XUTMY are read from the current user's registry on Load, and
''' each closing button stores its own XTIPO code before saving them back.
''' </summary>
Public Class FormCONVGEOUTM

    ''' <summary>
    ''' Load sets this to a 15-digit constant, and DEGGMS and GMSDEG overwrite it with 4 * Atan(1);
    ''' the degree and radian steps in both conversions divide or multiply by it.
    ''' </summary>
    Dim PI As Double                ' 3.14159265358979
    Dim XFATORESCALA As String      ' 0.9996 
    ''' <summary>
    ''' The index of each entry is the value stored in ICONV: 0 runs the geographic to UTM path and
    ''' 1 runs the reverse path.
    ''' </summary>
    Dim XLCONV(1) As String         'Geografica -> UTM / UTM -> Geografca
    ''' <summary>
    ''' The position of each name is the IDATUM code that both conversion routines test to choose
    ''' the semi-axes a and b, so reordering these entries changes which ellipsoid each name
    ''' selects.
    ''' </summary>
    Dim XLDATUM(3) As String        'SAD-69/Correga Alegre/WGS-84/SIRGAS2000
    Dim XLNS(1) As String           'Norte/Sul 
    Dim XLEW(1) As String           'Este/Oeste
    ''' <summary>
    ''' Central meridian magnitudes in whole degrees, six apart. The sign is applied later from
    ''' ComboBox3, so "45" with W means -45.
    ''' </summary>
    Dim XLMC(7) As String           'Meridianos Centrais UTM(6°)

    ''' <summary>
    ''' Index into XLDATUM. ComboBox2_TextChanged keeps it in step with the combo, and it is 3 when
    ''' the form opens.
    ''' </summary>
    Dim IDATUM As Short
    Dim IMC As Short
    ''' <summary>
    ''' Hemisphere index for ComboBox4 (0 = N, 1 = S), which gives the hemisphere for the UTM input.
    ''' </summary>
    Dim IHE As Short
    ''' <summary>
    ''' ILX and ILY hold the selected index of ComboBox5 (longitude E/W) and ComboBox6 (latitude
    ''' N/S), the hemisphere letters for the geographic input.
    ''' </summary>
    Dim ILX As Short
    Dim ILY As Short
    ''' <summary>
    ''' While True, the TextChanged handlers of TXTUTMX and TXTUTMY leave the geographic fields
    ''' alone. Each calculation raises it only around its own writes and lowers it afterwards, so
    ''' typing by the user still clears them.
    ''' </summary>
    Dim FLAGCALCULA As Boolean

    ''' <summary>
    ''' Signed decimal degrees produced by CALCULA_UTMGEO. CMDCALCULA_Click passes them on to the
    ''' convergence and scale factor step.
    ''' </summary>
    Dim VVLATDEC As Double
    Dim VVLONDEC As Double
    ''' <summary>
    ''' Hemisphere letters copied from ComboBox4 and ComboBox3 just before a UTM to geographic run.
    ''' They choose the southern false northing and the sign of the central meridian.
    ''' </summary>
    Dim VVNS As String
    Dim VVEW As String
    ''' <summary>
    ''' Formatted convergence text and scale factor text from the last run of
    ''' CALCULA_CONVERGENCIA_FATORDEESCALA.
    ''' </summary>
    Dim VVCM As String
    Dim VVFE As String

    ''' <summary>
    ''' The *1 strings end with the hemisphere letter. The *2 strings put a minus sign in front for
    ''' S or W instead.
    ''' </summary>
    Dim VVLATGMS1 As String
    Dim VVLATGMS2 As String
    Dim VVLONGMS1 As String
    Dim VVLONGMS2 As String

    ''' <summary>
    ''' The order of steps matters here. Each SelectedIndex assignment raises that combo's change
    ''' event at once, and LE_VAR_REGX must fill XTIPO before the test at the end.
    ''' </summary>
    Private Sub FormCONVGEOUTM_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        FLAGCALCULA = False

        XLCONV(0) = "Geografica -> UTM"
        XLCONV(1) = "UTM -> Geografica"
        ICONV = 0
        ComboBox1.Items.AddRange(XLCONV)
        ' This assignment raises ComboBox1_SelectedIndexChanged, which with index 0 loads the
        ' sample latitude and longitude into the geographic boxes.
        ComboBox1.SelectedIndex = ICONV

        XLDATUM(0) = "SAD-69"
        XLDATUM(1) = "Córrego Alegre"
        XLDATUM(2) = "WGS-84"
        XLDATUM(3) = "SIRGAS2000"
        IDATUM = 3
        ComboBox2.Items.AddRange(XLDATUM)
        ComboBox2.SelectedIndex = IDATUM

        XLNS(0) = "N"
        XLNS(1) = "S"
        IHE = 1
        ComboBox4.Items.AddRange(XLNS)
        ComboBox4.SelectedIndex = IHE

        XLEW(0) = "E"
        XLEW(1) = "W"
        IMC = 1
        ComboBox3.Items.AddRange(XLEW)
        ComboBox3.SelectedIndex = IMC

        XLMC(0) = "33"
        XLMC(1) = "39"
        XLMC(2) = "45"
        XLMC(3) = "51"
        XLMC(4) = "57"
        XLMC(5) = "63"
        XLMC(6) = "69"
        XLMC(7) = "75"
        ComboBox7.Items.AddRange(XLMC)
        ' With ComboBox3 on W, the default central meridian is -45.
        ComboBox7.Text = "45"

        PI = 3.14159265358979

        IHE = 1
        ComboBox4.Text = XLNS(IHE)
        ILX = 1 'x longitude
        ILY = 1 'y latitude
        ComboBox5.Items.AddRange(XLEW)
        ComboBox6.Items.AddRange(XLNS)
        ComboBox5.SelectedIndex = ILX
        ComboBox6.SelectedIndex = ILY

        ' Loads XTIPO and the saved UTM strings from the registry; the XTIPO test below depends on
        ' this.
        LE_VAR_REGX()

        If XTIPO = 1 Or XTIPO = 2 Then ' selecionar ponto - Paramétros dos pontos

            ' Codes 1 and 2 come from BTSELEPT and BTINDIPT. Setting index 1 raises
            ' ComboBox1_SelectedIndexChanged, which hides this form and shows FormCONVUTMGEO
            ' modally before the next lines run. The saved UTM values are written afterwards, and
            ' because FLAGCALCULA is False this clears the geographic fields.
            ICONV = 1
            ComboBox1.SelectedIndex = ICONV
            TXTUTMX.Text = XUTMX
            TXTUTMY.Text = XUTMY

        End If

    End Sub

    ''' <summary>
    ''' Clears the report and records the new direction in ICONV, then fills sample inputs for that
    ''' direction so a calculation can run straight away.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        RTCONV.Text = ""
        ICONV = ComboBox1.SelectedIndex
        If ICONV = 0 Then
            ' Sample point 38°18'57.660" and 5°2'29.430". The hemisphere comes from ComboBox5 and
            ' ComboBox6, which default to W and S.
            TXTLOG.Text = "38"
            TXTLOM.Text = "18"
            TXTLOS.Text = "57.660"
            TXTLAG.Text = "5"
            TXTLAM.Text = "2"
            TXTLAS.Text = "29.430"
            TXTLOG.Focus()
        End If

        If ICONV = 1 Then
            ' Writing the UTM boxes while FLAGCALCULA is False raises their TextChanged handlers,
            ' which blank the geographic boxes and the combos ComboBox5 and ComboBox6.
            TXTUTMX.Text = "762300.000"
            TXTUTMY.Text = "7468000.000"
            TXTUTMX.Focus()
        End If
        If ICONV = 1 Then
            ' Direction 1 is handed to FormCONVUTMGEO. This form hides, ShowModalDialog blocks
            ' until that form closes, and Dispose then releases it.
            Me.Hide()

            Dim FORMCONVUTM_GE As FormCONVUTMGEO
            FORMCONVUTM_GE = New FormCONVUTMGEO

            Bricscad.ApplicationServices.Application.ShowModalDialog(FORMCONVUTM_GE)
            FORMCONVUTM_GE.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Runs the conversion chosen in ICONV. The two If blocks cannot both run, because ICONV holds
    ''' only one value at a time.
    ''' </summary>
    Private Sub CMDCALCULA_Click(eventSender As Object, eventArgs As EventArgs) Handles CMDCALCULA.Click
        ' CALCULAR ....................
        If ICONV = 0 Then
            CALCULA_GEOUTM()
            ' BTMARCAPT is enabled only after a geographic to UTM run, when XUTMX and XUTMY hold
            ' the new result.
            BTMARCAPT.Enabled = True
        End If

        If ICONV = 1 Then
            ' The UTM hemisphere letters come from ComboBox4 and ComboBox3, not from ComboBox6 and
            ' ComboBox5, which belong to the geographic side.
            VVNS = ComboBox4.Text
            VVEW = ComboBox3.Text
            ' Val returns 0 for empty or non-numeric text. Fix(Val(...)) keeps the central
            ' meridian in whole degrees, so "45.7" becomes 45.
            CALCULA_UTMGEO(IDATUM, Val(TXTUTMY.Text), Val(TXTUTMX.Text), CInt(Fix(Val(ComboBox7.Text))), VVNS, VVEW)
            ' This call must follow CALCULA_UTMGEO, because it reads the VVLATDEC and VVLONDEC
            ' values set there.
            CALCULA_CONVERGENCIA_FATORDEESCALA(VVLATDEC, VVLONDEC, VVNS, VVEW)
        End If

    End Sub

    ''' <summary>
    ''' Inverse transverse Mercator. Northing and easting are turned into angles xi and eta, the
    ''' series terms are removed, tan of latitude is refined by Newton steps, and the results are
    ''' written as degrees, minutes and seconds into the geographic boxes and RTCONV.
    ''' </summary>
    Private Sub CALCULA_UTMGEO(XIDATUM As Integer,
                                      XUTMN As Double,
                                      XUTME As Double,
                                      XMC As Integer,
                                      XNS As String,
                                      XEW As String)

        Dim VVUTMN As Double
        Dim VVUTME As Double
        Dim VVMC As Integer

        VVUTME = XUTME
        VVUTMN = XUTMN
        VVMC = XMC
        ' West meridians become negative, so 45 with W gives -45. The E branch leaves the value
        ' unchanged.
        If XEW = "W" Then VVMC = VVMC * -1
        If XEW = "E" Then VVMC = VVMC

        Dim VVNSSINAL As Integer
        ' A letter other than N or S leaves VVNSSINAL at 0, which the tests below handle the same
        ' way as S.
        If XNS = "N" Then VVNSSINAL = 1
        If XNS = "S" Then VVNSSINAL = -1

        Dim VVA As Double
        Dim VVB As Double
        ' When XIDATUM matches no case, for example -1, VVA and VVB stay 0.
        Select Case XIDATUM ' 0=sad69/1=corrego/2=wgs-84/3=sirgas2000
            Case 0 'sad-69
                VVA = 6378160
                VVB = 6356774.71919531
            Case 1 'corrego
                VVA = 6378388
                VVB = 6356911.94612795
            Case 2 'wgs-84
                VVA = 6378137
                VVB = 6356752.31424518
            Case 3 'sirgas20000
                VVA = 6378137
                VVB = 6356752.31414036
        End Select

        Dim VVE As Double
        Dim VVK0 As Double

        ' First eccentricity e = sqrt(1 - (b/a)^2). For WGS-84 this is about 0.0818192.
        VVE = Math.Sqrt(1 - (VVB / VVA) ^ 2)
        ' Scale factor on the central meridian. Northing and easting are divided by k0 * R below.
        VVK0 = 0.9996

        Dim VVFALSOESTE As Double
        Dim VVN As Double
        Dim VVR As Double
        Dim VVN3 As Double
        Dim VVN4 As Double
        Dim VVN5 As Double
        Dim VVN6 As Double
        Dim VVN7 As Double
        Dim VVN8 As Double
        Dim VVN9 As Double

        ' UTM false easting. A point on the central meridian has easting 500000.
        VVFALSOESTE = 500000
        ' Third flattening n. For the SIRGAS2000 axes, n ≈ 0.00167922.
        VVN = (VVA - VVB) / (VVA + VVB)
        ' Series radius R that turns metres along the meridian into an angle. For SIRGAS2000, R ≈
        ' 6367449.146 m, so k0 * R ≈ 6364902.2 m.
        VVR = VVA / (1 + VVN) *
                (1 + (VVN ^ 2) * (1 / 4) +
                (VVN ^ 4) * (1 / 64) +
                (VVN ^ 6) * (1 / 256) +
                (VVN ^ 8) * (25 / 16384) +
                (VVN ^ 10) * (49 / 65536))

        ' VVN3 to VVN9 multiply the harmonics of order 2 to 14 in the sums below. They are the
        ' same polynomials in n, cut off at n^10, as BB1 to BB7 in CALCULA_GEOUTM.
        VVN3 = 1 / 2 * VVN - 2 / 3 * VVN ^ 2 + 37 / 96 * VVN ^ 3 - 1 / 360 * VVN ^ 4 - 81 / 512 * VVN ^ 5 +
               96199 / 604800 * VVN ^ 6 - 0.13967600343088624 * VVN ^ 7 + 0.11728137696050643 * VVN ^ 8 -
               0.07564682993845204 * VVN ^ 9 + 0.031220110524583594 * VVN ^ 10

        VVN4 = 1 / 48 * VVN ^ 2 + 1 / 15 * VVN ^ 3 - 437 / 1440 * VVN ^ 4 + 46 / 105 * VVN ^ 5 -
               1118711 / 3870720 * VVN ^ 6 + 51841 / 1209600 * VVN ^ 7 + 24749483 / 348364800 * VVN ^ 8 -
               0.0825257127682723 * VVN ^ 9 + 0.10655334542825998 * VVN ^ 10

        VVN5 = 17 / 480 * VVN ^ 3 - 37 / 840 * VVN ^ 4 - 209 / 4480 * VVN ^ 5 + 0.06138668430335097 * VVN ^ 6 +
               0.15952069210207231 * VVN ^ 7 - 0.3639893916847042 * VVN ^ 8 + 0.26628241074442655 * VVN ^ 9 -
               0.04074740799829801 * VVN ^ 10

        VVN6 = 4397 / 161280 * VVN ^ 4 - 11 / 504 * VVN ^ 5 - 830251 / 7257600 * VVN ^ 6 +
               0.1869933461600128 * VVN ^ 7 + 0.042295589017865495 * VVN ^ 8 - 0.24099671496199274 * VVN ^ 9 -
               0.017036401873367607 * VVN ^ 10
        VVN7 = 4583 / 161280 * VVN ^ 5 - 108847 / 3991680 * VVN ^ 6 - 8005831 / 63866880 * VVN ^ 7 +
               0.1838313515830877 * VVN ^ 8 + 0.20204924280973116 * VVN ^ 9 - 0.5153270518502853 * VVN ^ 10
        VVN8 = 20648693 / 638668800 * VVN ^ 6 - 0.031533210231126894 * VVN ^ 7 - 0.17070029912733595 * VVN ^ 8 +
               0.2501531511367821 * VVN ^ 9 + 0.3279611048084538 * VVN ^ 10
        VVN9 = 0.03973552796306703 * VVN ^ 7 - 0.03993272440972094 * VVN ^ 8 - 0.23917275861375797 * VVN ^ 9 +
               0.34215442318796035 * VVN ^ 10

        Dim VVXI As Double
        Dim VVXI1 As Double

        ' Southern northings are counted down from the false northing of 10,000,000. N = 7,468,000
        ' gives (10,000,000 - 7,468,000) / 6,364,902 ≈ 0.3978 rad.
        If VVNSSINAL = 1 Then
            VVXI = VVUTMN / (VVK0 * VVR)
        Else
            VVXI = (10000000 - VVUTMN) / (VVK0 * VVR)
        End If

        ' An easting of 500000 makes VVXI1 = 0, so eta is 0, VVDLONRAD is 0, and the longitude
        ' equals the central meridian.
        VVXI1 = (VVUTME - VVFALSOESTE) / (VVK0 * VVR)

        Dim VVXIM As Double
        Dim VVETA As Double

        ' Subtracting the harmonic sums turns the scaled UTM angles into xi and eta on the
        ' conformal sphere. Sin/cosh goes into xi and cos/sinh goes into eta.
        VVXIM = VVXI - (VVN3 * Math.Sin(2 * VVXI) * Math.Cosh(2 * VVXI1) +
                        VVN4 * Math.Sin(4 * VVXI) * Math.Cosh(4 * VVXI1) +
                        VVN5 * Math.Sin(6 * VVXI) * Math.Cosh(6 * VVXI1) +
                        VVN6 * Math.Sin(8 * VVXI) * Math.Cosh(8 * VVXI1) +
                        VVN7 * Math.Sin(10 * VVXI) * Math.Cosh(10 * VVXI1) +
                        VVN8 * Math.Sin(12 * VVXI) * Math.Cosh(12 * VVXI1) +
                        VVN9 * Math.Sin(14 * VVXI) * Math.Cosh(14 * VVXI1))
        VVETA = VVXI1 - (VVN3 * Math.Cos(2 * VVXI) * Math.Sinh(2 * VVXI1) +
                         VVN4 * Math.Cos(4 * VVXI) * Math.Sinh(4 * VVXI1) +
                         VVN5 * Math.Cos(6 * VVXI) * Math.Sinh(6 * VVXI1) +
                         VVN6 * Math.Cos(8 * VVXI) * Math.Sinh(8 * VVXI1) +
                         VVN7 * Math.Cos(10 * VVXI) * Math.Sinh(10 * VVXI1) +
                         VVN8 * Math.Cos(12 * VVXI) * Math.Sinh(12 * VVXI1) +
                         VVN9 * Math.Cos(14 * VVXI) * Math.Sinh(14 * VVXI1))

        ' Latitude/Longitud Dec Fixed= 0 => Isometrica => Geografica
        ' Latitude
        Dim VVTAO As Double
        Dim VVDLONRAD As Double
        Dim VVTAOI As Double
        Dim VVFUNCTAO As Double
        Dim VVFUNCSIGMA As Double
        Dim VVDELTATAO As Double
        Dim VVPHI1 As Double
        Dim VVFUNCTAON As Double
        Dim VVFUNCSIGMAN As Double
        Dim VVDELTATAON As Double
        Dim VVPHI2 As Double
        Dim VVFUNCTAON1 As Double
        Dim VVFUNCSIGMAN1 As Double
        Dim VVDELTATAON1 As Double
        Dim VVPHI3 As Double
        Dim VVFUNCTAON2 As Double
        Dim VVFUNCSIGMAN2 As Double
        Dim VVDELTATAON2 As Double
        Dim VVPHI4 As Double
        Dim VVFUNCTAON3 As Double
        Dim VVFUNCSIGMAN3 As Double
        Dim VVDELTATAON3 As Double
        Dim VVPHI5 As Double
        Dim VVFUNCTAON4 As Double
        Dim VVFUNCSIGMAN4 As Double
        Dim VVDELTATAON4 As Double
        Dim VVPHI6 As Double
        Dim VVFUNCTAON5 As Double
        Dim VVFUNCSIGMAN5 As Double
        Dim VVDELTATAON5 As Double
        Dim VVPHID As Double

        ' Tangent of the conformal latitude, taken from xi and eta. The Newton steps below solve
        ' for the tangent of geodetic latitude that produces this value.
        VVTAO = Math.Sin(VVXIM) / Math.Sqrt(Math.Pow(Math.Sinh(VVETA), 2) + Math.Pow(Math.Cos(VVXIM), 2))
        ' The longitude offset from the central meridian in radians. It is converted to degrees into
        ' VVDLONDEG.
        VVDLONRAD = Math.Atan(Math.Sinh(VVETA) / Math.Cos(VVXIM))
        ' The Newton iteration starts from the conformal value, which differs from the answer only
        ' by a term of order e^2.
        VVTAOI = VVTAO

        ' VVFUNCTAO is sinh(e * atanh(e * sin phi)) written in terms of tan phi. VVFUNCSIGMA is
        ' the difference between the conformal tangent produced by the guess and the target VVTAO.
        ' VVDELTATAO is its derivative, so VVPHI1 is one Newton step.
        VVFUNCTAO = Math.Sinh(VVE * ATanH(VVE * VVTAOI / Math.Sqrt(1 + Math.Pow(VVTAOI, 2))))
        VVFUNCSIGMA = VVTAOI * Math.Sqrt(1 + Math.Pow(VVFUNCTAO, 2)) - VVFUNCTAO * Math.Sqrt(1 + Math.Pow(VVTAOI, 2)) - VVTAO
        VVDELTATAO = (Math.Sqrt((1 + Math.Pow(VVFUNCTAO, 2)) * (1 + Math.Pow(VVTAOI, 2))) - VVFUNCTAO * VVTAOI) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVTAOI, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVTAOI, 2))
        VVPHI1 = VVTAOI - VVFUNCSIGMA / VVDELTATAO

        ' The same step is repeated, six more times in all, ending at VVPHID. The count is fixed,
        ' there is no convergence test, and every VVPHI value is a tangent, not an angle.
        VVFUNCTAON = Math.Sinh(VVE * ATanH(VVE * VVPHI1 / Math.Sqrt(1 + Math.Pow(VVPHI1, 2))))
        VVFUNCSIGMAN = VVPHI1 * Math.Sqrt(1 + Math.Pow(VVFUNCTAON, 2)) - VVFUNCTAON * Math.Sqrt(1 + Math.Pow(VVPHI1, 2)) - VVTAO
        VVDELTATAON = (Math.Sqrt((1 + Math.Pow(VVFUNCTAON, 2)) * (1 + Math.Pow(VVPHI1, 2))) - VVFUNCTAON * VVPHI1) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVPHI1, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVPHI1, 2))
        VVPHI2 = VVPHI1 - VVFUNCSIGMAN / VVDELTATAON

        VVFUNCTAON1 = Math.Sinh(VVE * ATanH(VVE * VVPHI2 / Math.Sqrt(1 + Math.Pow(VVPHI2, 2))))
        VVFUNCSIGMAN1 = VVPHI2 * Math.Sqrt(1 + Math.Pow(VVFUNCTAON1, 2)) - VVFUNCTAON1 * Math.Sqrt(1 + Math.Pow(VVPHI2, 2)) - VVTAO
        VVDELTATAON1 = (Math.Sqrt((1 + Math.Pow(VVFUNCTAON1, 2)) * (1 + Math.Pow(VVPHI2, 2))) - VVFUNCTAON1 * VVPHI2) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVPHI2, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVPHI2, 2))
        VVPHI3 = VVPHI2 - VVFUNCSIGMAN1 / VVDELTATAON1

        VVFUNCTAON2 = Math.Sinh(VVE * ATanH(VVE * VVPHI3 / Math.Sqrt(1 + Math.Pow(VVPHI3, 2))))
        VVFUNCSIGMAN2 = VVPHI3 * Math.Sqrt(1 + Math.Pow(VVFUNCTAON2, 2)) - VVFUNCTAON2 * Math.Sqrt(1 + Math.Pow(VVPHI3, 2)) - VVTAO
        VVDELTATAON2 = (Math.Sqrt((1 + Math.Pow(VVFUNCTAON2, 2)) * (1 + Math.Pow(VVPHI3, 2))) - VVFUNCTAON2 * VVPHI3) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVPHI3, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVPHI3, 2))
        VVPHI4 = VVPHI3 - VVFUNCSIGMAN2 / VVDELTATAON2

        VVFUNCTAON3 = Math.Sinh(VVE * ATanH(VVE * VVPHI4 / Math.Sqrt(1 + Math.Pow(VVPHI4, 2))))
        VVFUNCSIGMAN3 = VVPHI4 * Math.Sqrt(1 + Math.Pow(VVFUNCTAON3, 2)) - VVFUNCTAON3 * Math.Sqrt(1 + Math.Pow(VVPHI4, 2)) - VVTAO
        VVDELTATAON3 = (Math.Sqrt((1 + Math.Pow(VVFUNCTAON3, 2)) * (1 + Math.Pow(VVPHI4, 2))) - VVFUNCTAON3 * VVPHI4) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVPHI4, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVPHI4, 2))
        VVPHI5 = VVPHI4 - VVFUNCSIGMAN3 / VVDELTATAON3

        VVFUNCTAON4 = Math.Sinh(VVE * ATanH(VVE * VVPHI5 / Math.Sqrt(1 + Math.Pow(VVPHI5, 2))))
        VVFUNCSIGMAN4 = VVPHI5 * Math.Sqrt(1 + Math.Pow(VVFUNCTAON4, 2)) - VVFUNCTAON4 * Math.Sqrt(1 + Math.Pow(VVPHI5, 2)) - VVTAO
        VVDELTATAON4 = (Math.Sqrt((1 + Math.Pow(VVFUNCTAON4, 2)) * (1 + Math.Pow(VVPHI5, 2))) - VVFUNCTAON4 * VVPHI5) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVPHI5, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVPHI5, 2))
        VVPHI6 = VVPHI5 - VVFUNCSIGMAN4 / VVDELTATAON4

        VVFUNCTAON5 = Math.Sinh(VVE * ATanH(VVE * VVPHI6 / Math.Sqrt(1 + Math.Pow(VVPHI6, 2))))
        VVFUNCSIGMAN5 = VVPHI6 * Math.Sqrt(1 + Math.Pow(VVFUNCTAON5, 2)) - VVFUNCTAON5 * Math.Sqrt(1 + Math.Pow(VVPHI6, 2)) - VVTAO
        VVDELTATAON5 = (Math.Sqrt((1 + Math.Pow(VVFUNCTAON5, 2)) * (1 + Math.Pow(VVPHI6, 2))) - VVFUNCTAON5 * VVPHI6) * (1 - Math.Pow(VVE, 2)) * Math.Sqrt(1 + Math.Pow(VVPHI6, 2)) / (1 + (1 - Math.Pow(VVE, 2)) * Math.Pow(VVPHI6, 2))
        VVPHID = VVPHI6 - VVFUNCSIGMAN5 / VVDELTATAON5

        Dim VVDLONDEG As Double
        Dim VVLATDEG1 As Double
        Dim VVLATDEG2 As Double
        Dim VVLATDEG3 As Double
        Dim VVLATDEG4 As Double
        Dim VVLATDEG5 As Double
        Dim VVLATDEG6 As Double
        Dim VVLATDEGDEC As Double    ' latitude dec

        ' Radians to degrees using the field PI. Only VVLATDEGDEC is used for the result further
        ' down.
        VVDLONDEG = VVDLONRAD * 180 / PI
        VVLATDEG1 = Math.Atan(VVPHI1) * 180 / PI
        VVLATDEG2 = Math.Atan(VVPHI2) * 180 / PI
        VVLATDEG3 = Math.Atan(VVPHI3) * 180 / PI
        VVLATDEG4 = Math.Atan(VVPHI4) * 180 / PI
        VVLATDEG5 = Math.Atan(VVPHI5) * 180 / PI
        VVLATDEG6 = Math.Atan(VVPHI6) * 180 / PI
        VVLATDEGDEC = Math.Atan(VVPHID) * 180 / PI

        ' //////////////////////////////////////////////////////////////////////
        Dim VVLAGM As Double        ' MODULO
        Dim VVLAGORESULT As Double

        ' The magnitude of the latitude is kept and the sign comes from the hemisphere, because
        ' the southern branch already folded the northing into a positive angle.
        VVLAGM = Math.Abs(VVLATDEGDEC)
        If VVNSSINAL = 1 Then
            VVLAGORESULT = VVLAGM
        Else
            VVLAGORESULT = VVLAGM * -1
        End If

        Dim VVLOMORESULT As Double
        Dim VVLOMM As Double        ' MODULO

        ' The central meridian plus the signed offset. Eastings above 500000 give a positive
        ' VVDLONDEG, which moves the result east of VVMC.
        VVLOMORESULT = VVMC + VVDLONDEG
        VVLOMM = Math.Abs(VVDLONDEG)

        Dim VVLAGMX As Integer
        Dim VVLAMMX As Integer
        Dim VVLASSX As Double

        VVLAGMX = CInt(Fix(Math.Abs(VVLAGORESULT))) * Math.Sign(VVLAGORESULT)
        VVLAMMX = CInt(Fix(Math.Abs(60 * (VVLAGORESULT - VVLAGMX))))
        VVLASSX = 3600 * (Math.Abs(VVLAGORESULT - VVLAGMX) - VVLAMMX / 60)
        ' SS / GG.MMSS
        Dim VVLATGMS As String

        VVLATGMS = CStr(VVLAGMX) & "°" & CStr(VVLAMMX) & "'" & VVLASSX.ToString("F5") & """"

        ' //////////////////////////////////////////////////////////////////////
        'LONGITUDE
        Dim VVLOGMX As Integer
        Dim VVLOMMX As Integer
        Dim VVLOSSX As Double

        VVLOGMX = CInt(Fix(VVLOMORESULT)) * Math.Sign(VVLATDEGDEC)
        VVLOMMX = CInt(Fix(Math.Abs(60 * (VVLOMORESULT - VVLOGMX))))
        VVLOSSX = 3600 * (Math.Abs(VVLOMORESULT - VVLOGMX) - VVLOMMX / 60)
        ' SS / GG.MMSS
        Dim VVLONMGMS As String

        VVLONMGMS = CStr(VVLOGMX) & "°" & CStr(VVLOMMX) & "'" & VVLOSSX.ToString("F5") & """"

        ' Raised while the result boxes are written and lowered at the end of the method.
        FLAGCALCULA = True

        Dim VVLONMGG As Double

        VVLONMGG = VVLOMORESULT

        ' The boxes hold magnitudes only, and the hemisphere letter goes to ComboBox5. For -42.5:
        ' degrees 42, minutes 30, seconds "00.000".
        TXTLOG.Text = Math.Abs(Fix(VVLONMGG))
        TXTLOM.Text = Math.Abs(Fix(((VVLONMGG) - Fix(VVLONMGG)) * 60))
        TXTLOS.Text = Format(Math.Abs(((((VVLONMGG) - Fix(VVLONMGG)) * 60) - Fix(((VVLONMGG) - Fix(VVLONMGG)) * 60)) *
                                      60), "00.000")

        ' Copies the UTM E/W letter, so the geographic hemisphere matches the sign already built
        ' into VVLONDEC.
        ComboBox5.Text = ComboBox3.Text

        ' Signed decimal longitude, kept for CALCULA_CONVERGENCIA_FATORDEESCALA and printed with
        ' ten decimals below.
        VVLONDEC = VVLONMGG

        VVLONGMS1 = TXTLOG.Text & "°" & TXTLOM.Text & "'" & TXTLOS.Text & """" & " " & VVEW

        If VVEW = "W" Then
            VVLONGMS2 = "-" & TXTLOG.Text & "°" & TXTLOM.Text & "'" & TXTLOS.Text & """" & " "
        End If

        If VVEW = "E" Then
            VVLONGMS2 = TXTLOG.Text & "°" & TXTLOM.Text & "'" & TXTLOS.Text & """" & " "
        End If

        ' The report is replaced here and then appended to; the convergence step adds its lines
        ' afterwards.
        RTCONV.Text = "--------------------" & vbCrLf

        RTCONV.Text = RTCONV.Text & "UTM X ......  = " & TXTUTMX.Text & vbCrLf
        RTCONV.Text = RTCONV.Text & "LONGITUDE = " & VVLONGMS1 & vbCrLf
        RTCONV.Text = RTCONV.Text & "................  = " & VVLONGMS2 & vbCrLf

        RTCONV.Text = RTCONV.Text & "................  = " & VVLONDEC.ToString("F10") & vbCrLf  ' LONGITUDE

        'LATITUDE
        Dim VVLAGMGG As Double

        VVLAGMGG = VVLAGORESULT

        ' The same split into degrees, minutes and seconds as the longitude, applied to the signed
        ' latitude.
        TXTLAG.Text = Math.Abs(Fix(VVLAGMGG))
        TXTLAM.Text = Math.Abs(Fix(((VVLAGMGG) - Fix(VVLAGMGG)) * 60))
        TXTLAS.Text = Format(Math.Abs(((((VVLAGMGG) - Fix(VVLAGMGG)) * 60) - Fix(((VVLAGMGG) - Fix(VVLAGMGG)) * 60)) *
                                      60), "00.000")
        ' Copies the N/S letter chosen for the UTM input into the latitude hemisphere combo.
        ComboBox6.Text = ComboBox4.Text

        VVLATDEC = VVLAGMGG

        VVLATGMS1 = TXTLAG.Text & "°" & TXTLAM.Text & "'" & TXTLAS.Text & """" & " " & VVNS

        If VVNS = "S" Then
            VVLATGMS2 = "-" & TXTLAG.Text & "°" & TXTLAM.Text & "'" & TXTLAS.Text & """" & " "
        End If
        If VVNS = "N" Then
            VVLATGMS2 = TXTLAG.Text & "°" & TXTLAM.Text & "'" & TXTLAS.Text & """" & " "
        End If

        RTCONV.Text = RTCONV.Text & "--------------------" & vbCrLf

        RTCONV.Text = RTCONV.Text & "UTM Y .... = " & TXTUTMY.Text & vbCrLf
        RTCONV.Text = RTCONV.Text & "LATITUDE = " & VVLATGMS1 & vbCrLf
        RTCONV.Text = RTCONV.Text & ".............. = " & VVLATGMS2 & vbCrLf

        RTCONV.Text = RTCONV.Text & ".............. = " & VVLATDEC.ToString("F10") & vbCrLf
        RTCONV.Text = RTCONV.Text & "--------------------" & vbCrLf
        ' Lowers the flag so that later typing in the UTM boxes clears the geographic fields
        ' again.
        FLAGCALCULA = False
    End Sub

    ' /////////////////////////////////////////////////////////////////////////////////////
    Private Sub CALCULA_GEOUTM()
        ' Forward transverse Mercator. The latitude and longitude boxes are read, the zone and
        ' central meridian are found, the conformal latitude is formed, the forward harmonic
        ' series is summed, and the result is scaled by k0 * R and offset by the false easting and
        ' northing.
        Dim VXGMS As String
        Dim A As Double
        Dim B As Double
        Dim K5 As Double
        Dim K6 As Double
        Dim E As Double
        Dim J As Double
        Dim K1 As Double
        Dim N As Double
        Dim Q As Double

        Dim SINAL As Integer
        Dim SINAL1 As Integer

        SINAL1 = 1
        ' Only the text "W" makes the longitude negative. Any other text, including empty, counts
        ' as east.
        If ComboBox5.Text = "W" Then SINAL1 = -1

        Dim SINALE As Integer
        Dim GRAUB As Integer
        Dim MINB As Integer
        Dim GRAUL As Integer
        Dim MINL As Integer
        Dim SEGL As Double

        ' CInt throws on empty or non-numeric text, so the degree and minute boxes must be filled
        ' again after a UTM edit has blanked them. Decimal text is rounded to a whole number.
        GRAUL = CInt(TXTLOG.Text)
        GRAUL = GRAUL * SINAL1
        MINL = CInt(TXTLOM.Text)

        Dim FUSO As Integer
        Dim MERC As Integer
        Dim SEGB As Double

        ' Val accepts decimal seconds written with a dot and returns 0 for empty text.
        SEGL = Val(TXTLOS.Text)

        SINAL = 1
        ' "S" makes the latitude negative. Any other text counts as north.
        If ComboBox6.Text = "S" Then SINAL = -1

        GRAUB = CInt(TXTLAG.Text)
        GRAUB = GRAUB * SINAL
        MINB = CInt(TXTLAM.Text)
        SEGB = Val(TXTLAS.Text)
        ' /////////////////////////////////////////////////////////////////////////////////
        Dim A2, A3, A4, A5, A6, A7, A8, A9, A10, A11 As Double
        Dim BB1, BB2, BB3, BB4, BB5, BB6, BB7, BB8, BB9, BB10 As Double
        Dim LITXI, XI1, LITXIM, LITXIM1, DLAM As Double
        Dim LATG0, LATGQ, LATGL, LATG, LATGLT, LASTG, ETALG, LASTL, LALAL As Double
        Dim XUT, XUV As Double
        Dim XUTMN As Double
        Dim XUTME As Double

        Dim VVLAT As Double
        Dim VVLONG As Double

        ' The sign of the whole angle is taken from the hemisphere, while minutes and seconds are
        ' added as magnitudes.
        VVLAT = (Math.Abs(GRAUB) + ((MINB / 60) + (SEGB / 3600))) * SINAL
        ' Defaults: -(38 + 18/60 + 57.66/3600) = -38.316017 and -(5 + 2/60 + 29.43/3600) =
        ' -5.041508.
        VVLONG = (Math.Abs(GRAUL) + ((MINL / 60) + (SEGL / 3600))) * SINAL1

        Dim VVLAT1 As Double = VVLAT
        Dim VVLONG1 As Double = VVLONG
        Dim VVLATABS As Double = Math.Abs(VVLAT1)
        Dim VVLONGABS As Double = Math.Abs(VVLONG1)
        Dim VVLATS As Double = VVLATABS * SINAL
        Dim VVLONGS As Double = VVLONGABS * SINAL1
        Dim VVLATS1 As Double = VVLATS
        Dim VVLONGS1 As Double = VVLONGABS

        'FUSO E MERIDIANO CENTRAL
        If VVLONGS < 0 Then
            ' Western zone number. -38.316017 gives Fix(141.684 / 6) + 1 = 24.
            FUSO = CInt(Fix((180 + VVLONGS) / 6) + 1)
        Else
            FUSO = CInt(Fix(Math.Abs(VVLONGS / 6) + 31))
        End If
        ' Central meridian of the zone. Zone 24 gives 6 * 24 - 183 = -39 and zone 23 gives -45.
        MERC = 6 * FUSO - 183

        ' The offset from the meridian is kept as a magnitude, 0.683983 for the default point, and
        ' SINALE records the side: 1 east of the meridian, -1 otherwise.
        Dim VVDLON As Double = Math.Abs(VVLONGS - MERC)
        Dim VVDLONR As Double = VVDLON * PI / 180
        If VVLONGS > MERC Then SINALE = 1 Else SINALE = -1
        ' //////////////////////////////////////////////////////////////////////////////////

        If IDATUM = 0 Then             'SAD-69
            A = 6378160                'CALCULOS DE COORDENADAS: FONTE ''
            B = 6356774.71919531       'WWW.IGAC.GOV.CO/IGAC_WEB/DOWNLOAD/PAG/PUB_TECNICOS/ARTICULO(C).PDF''

        End If

        If IDATUM = 1 Then             'CORREGO ALEGRE
            A = 6378388                'CALCULOS DE COORDENADAS: FONTE ''
            B = 6356911.94612795       'WWW.IGAC.GOV.CO/IGAC_WEB/DOWNLOAD/PAG/PUB_TECNICOS/ARTICULO(C).PDF''

        End If

        If IDATUM = 2 Then             'WGS-84
            A = 6378137                'CALCULOS DE COORDENADAS: FONTE ''
            B = 6356752.31424518       'WWW.IGAC.GOV.CO/IGAC_WEB/DOWNLOAD/PAG/PUB_TECNICOS/ARTICULO(C).PDF''

        End If

        If IDATUM = 3 Then             'SIRGAS2000
            A = 6378137                'CALCULOS DE COORDENADAS: FONTE ''
            B = 6356752.31414036       'WWW.IGAC.GOV.CO/IGAC_WEB/DOWNLOAD/PAG/PUB_TECNICOS/ARTICULO(C).PDF''

        End If

        'CALCULO DE ACHATAMENTO (E) E FLATENNING (1/E=F)=300; (E2)-(A2) E A/B=E=(A2-B2)/A=E^2 ; E2=1-(B/A) (B/A)=1-E2

        K5 = (A - B) / (A)         'ACHATAMENTO DO ELIPSOIDE

        K1 = 1 / K5

        'FLATENING RECIPROCO DE K5
        K6 = (A * B) ^ (1 / 2)     'RAIO MÉDIO (NÃO UTILIZADO)
        'ESCALA
        E = 0.9996                 'FATOR DE ESCALA NO MERIDIAMO CENTRAL

        ' First eccentricity, the same quantity as VVE in CALCULA_UTMGEO.
        Q = Math.Sqrt(1 - (B / A) ^ 2)

        ' Third flattening n. Every series coefficient below is a polynomial in it.
        J = (A - B) / (A + B)

        ' The same series radius as VVR in CALCULA_UTMGEO, so both directions scale with the same
        ' R.
        N = A / (1 + J) * (1 + (J ^ 2 * (1 / 4)) + (J ^ 4 * (1 / 64)) + (J ^ 6 * (1 / 256)) +
                            (J ^ 8 * (25 / 16384)) + (J ^ 10 * (49 / 65536)))

        ' A2..A8 are the forward coefficients for orders 2 to 14. Only these enter the sums below.
        A2 = (0.5 * (J) - (2 / 3) * (J) ^ 2 + (5 / 16) * (J) ^ 3 + (41 / 180) * (J) ^ 4 -
              (127 / 288) * (J) ^ 5 + (7891 / 37800) * (J) ^ 6 + (72161 / 387072) * (J) ^ 7 -
              (18975107 / 50803200) * (J) ^ 8 + (60193001 / 290304000) * (J) ^ 9 +
              (134592031 / 1026432000) * (J) ^ 10)

        A3 = ((13 / 48) * (J) ^ 2 - (3 / 5) * (J) ^ 3 + (557 / 1440) * (J) ^ 4 + (281 / 630) * (J) ^ 5 -
              (1983433 / 1935360) * (J) ^ 6 + (13769 / 28800) * (J) ^ 7 + (148003883 / 174182400) * (J) ^ 8 -
              (705286231 / 465696000) * (J) ^ 9 + 0.529147493753463 * (J) ^ 10)

        A4 = ((61 / 240) * (J) ^ 3 - (103 / 140) * (J) ^ 4 + (15061 / 26880) * (J) ^ 5 +
              (167603 / 181440) * (J) ^ 6 - (67102379 / 29030400) * (J) ^ 7 +
              (79682431 / 79833600) * (J) ^ 8 + 2.96160312152402 * (J) ^ 9 -
              5.048584790534795 * (J) ^ 10)

        A5 = ((49561 / 161280) * (J) ^ 4 - (179 / 168) * (J) ^ 5 + (6601661 / 7257600) * (J) ^ 6 +
              (97445 / 49896) * (J) ^ 7 - (40176129013 / 7664025600) * (J) ^ 8 +
              (138471097 / 66528000) * (J) ^ 9 + 9.193315354713942 * (J) ^ 10)

        A6 = ((34729 / 80640) * (J) ^ 5 - (3418889 / 1995840) * (J) ^ 6 +
              (14644087 / 9123840) * (J) ^ 7 + (2605413599 / 622702080) * (J) ^ 8 -
              (31015475399 / 2583060480) * (J) ^ 9 + (5820486440369 / 1307674368000) * (J) ^ 10)

        A7 = ((212378941 / 319334400) * (J) ^ 6 - (30705481 / 10378368) * (J) ^ 7 +
              (175214326799 / 58118860800) * (J) ^ 8 + (870492877 / 96096000) * (J) ^ 9 -
              27.768859106101516 * (J) ^ 10)

        A8 = ((1522256789 / 1383782400) * (J) ^ 7 - (16759934899 / 3113510400) * (J) ^ 8 +
              (1315149374443 / 221405184000) * (J) ^ 9 + 19.78528970152639 * (J) ^ 10)

        A9 = (1.9151617577185567 * (J) ^ 8 - 10.187966742787667 * (J) ^ 9 +
              12.146370440639403 * (J) ^ 10)

        A10 = (3.468948309568494 * (J) ^ 9 - 19.886230919705614 * (J) ^ 10)

        A11 = 6.4848817834339805 * (J) ^ 10

        BB1 = 1 / 2 * J - 2 / 3 * J ^ 2 + 37 / 96 * J ^ 3 - 1 / 360 * J ^ 4 - 81 / 512 * J ^ 5 +
              96199 / 604800 * J ^ 6 - 0.13967600343088624 * J ^ 7 + 0.11728137696050643 * J ^ 8 -
              0.07564682993845204 * J ^ 9 + 0.031220110524583594 * J ^ 10
        BB2 = 1 / 48 * J ^ 2 + 1 / 15 * J ^ 3 - 437 / 1440 * J ^ 4 + 46 / 105 * J ^ 5 -
              1118711 / 3870720 * J ^ 6 + 51841 / 1209600 * J ^ 7 + 24749483 / 348364800 * J ^ 8 -
              0.0825257127682723 * J ^ 9 + 0.10655334542825998 * J ^ 10
        BB3 = 17 / 480 * J ^ 3 - 37 / 840 * J ^ 4 - 209 / 4480 * J ^ 5 + 0.06138668430335097 * J ^ 6 +
              0.15952069210207231 * J ^ 7 - 0.3639893916847042 * J ^ 8 + 0.26628241074442655 * J ^ 9 -
              0.04074740799829801 * J ^ 10
        BB4 = 4397 / 161280 * J ^ 4 - 11 / 504 * J ^ 5 - 830251 / 7257600 * J ^ 6 +
              0.1869933461600128 * J ^ 7 + 0.042295589017865495 * J ^ 8 - 0.24099671496199274 * J ^ 9 -
              0.017036401873367607 * J ^ 10
        BB5 = 4583 / 161280 * J ^ 5 - 108847 / 3991680 * J ^ 6 - 8005831 / 63866880 * J ^ 7 +
              0.1838313515830877 * J ^ 8 + 0.20204924280973116 * J ^ 9 - 0.5153270518502853 * J ^ 10
        BB6 = 20648693 / 638668800 * J ^ 6 - 0.031533210231126894 * J ^ 7 - 0.17070029912733595 * J ^ 8 +
              0.2501531511367821 * J ^ 9 + 0.3279611048084538 * J ^ 10
        BB7 = 0.03973552796306703 * J ^ 7 - 0.03993272440972094 * J ^ 8 - 0.23917275861375797 * J ^ 9 +
              0.34215442318796035 * J ^ 10
        BB8 = 0.05155756577373631 * J ^ 8 - 0.052912663590483675 * J ^ 9 - 0.3494328202453706 * J ^ 10
        BB9 = 0.06974577174373775 * J ^ 9 - 0.07284532481968396 * J ^ 10
        BB10 = 0.09750167787472062 * J ^ 10

        ' The magnitude of the latitude is used, so northing is computed for the northern case and
        ' then reflected below for the southern hemisphere.
        LITXI = VVLATABS
        XI1 = LITXI * PI / 180

        LITXIM = VVLONGS1

        LITXIM1 = VVDLON
        ' The longitude offset in radians, never negative; SINALE applies the east or west side to
        ' the easting.
        DLAM = LITXIM1 * PI / 180

        LATG0 = Math.Atan(Math.Sinh(ASinH(Math.Tan(XI1)) - (Q * ATanH(Q * Math.Sin(XI1)))))
        ' sigma = sinh(e * atanh(e * sin phi)), with sin phi written as tan / sqrt(1 + tan^2).
        LATGQ = Math.Sinh((Q * ATanH((Q * Math.Tan(XI1)) / Math.Sqrt(1 + (Math.Tan(XI1)) ^ 2))))
        ' Conformal latitude: tan chi = tan phi * sqrt(1 + sigma^2) - sigma * sqrt(1 + tan^2 phi).
        LATGL = Math.Atan((Math.Tan(XI1) * (Math.Sqrt(1 + (LATGQ * LATGQ))) - (LATGQ * (Math.Sqrt(1 + (Math.Tan(XI1)) ^ 2)))))
        LATG = Math.Tan(XI1)                                         'LAT GEODESICA
        LATGLT = Math.Tan(LATGL)                                     'LATGLETA
        ' Spherical transverse Mercator on the conformal latitude. xi' = atan(tan chi / cos
        ' lambda) and eta' = asinh(sin lambda / sqrt(tan^2 chi + cos^2 lambda)).
        LASTG = Math.Atan(LATGLT / Math.Cos(DLAM))
        ETALG = ASinH((Math.Sin(DLAM) / Math.Sqrt(LATGLT * LATGLT + (Math.Cos(DLAM) ^ 2))))
        ' Adds the harmonic terms A2 to A8, the reverse of the subtraction in CALCULA_UTMGEO. On
        ' the central meridian eta' is 0, so LALAL is 0 and the easting is exactly 500000.
        LASTL = LASTG + (A2 * Math.Sin(2 * LASTG) * Math.Cosh(2 * ETALG)) +
                (A3 * Math.Sin(4 * LASTG) * Math.Cosh(4 * ETALG)) + (A4 * Math.Sin(6 * LASTG) * Math.Cosh(6 * ETALG)) +
                (A5 * Math.Sin(8 * LASTG) * Math.Cosh(8 * ETALG)) + (A6 * Math.Sin(10 * LASTG) * Math.Cosh(10 * ETALG)) +
                (A7 * Math.Sin(12 * LASTG) * Math.Cosh(12 * ETALG)) +
                (A8 * Math.Sin(14 * LASTG) * Math.Cosh(14 * ETALG))
        LALAL = (ETALG + (A2 * Math.Cos(2 * LASTG) * Math.Sinh(2 * ETALG)) +
                 (A3 * Math.Cos(4 * LASTG) * Math.Sinh(4 * ETALG)) +
                 (A4 * Math.Cos(6 * LASTG) * Math.Sinh(6 * ETALG)) +
                 (A5 * Math.Cos(8 * LASTG) * Math.Sinh(8 * ETALG)) +
                 (A6 * Math.Cos(10 * LASTG) * Math.Sinh(10 * ETALG)) +
                 (A7 * Math.Cos(12 * LASTG) * Math.Sinh(12 * ETALG)) +
                 (A8 * Math.Cos(14 * LASTG) * Math.Sinh(14 * ETALG)))

        ' Angles become metres by multiplying by k0 * R.
        XUT = E * N * LALAL
        XUV = E * N * LASTL

        ' The southern hemisphere uses a false northing of 10,000,000 minus the distance from the
        ' equator.
        If SINAL = 1 Then
            XUTMN = XUV
        Else
            XUTMN = 10000000 - XUV
        End If
        ' The default point lies east of -39, so SINALE = 1 and the easting is above 500000.
        XUTME = 500000 + SINALE * XUT

        ' Raised so that writing TXTUTMX and TXTUTMY does not clear the latitude and longitude
        ' inputs through their TextChanged handlers.
        FLAGCALCULA = True
        TXTUTMX.Text = Format(XUTME, "0.000")
        TXTUTMY.Text = Format(XUTMN, "0.000")

        ' Copied into the shared strings, which GR_VAR_REGX stores when one of the closing buttons
        ' is pressed.
        XUTMX = TXTUTMX.Text
        XUTMY = TXTUTMY.Text

        ' The report line shows the typed DMS text followed by the signed decimal value, for
        ' example -38.316017.
        VXGMS = TXTLOG.Text & "°" & TXTLOM.Text & "'" & TXTLOS.Text & """" & " " & CStr(VVLONG)

        RTCONV.Text = "--------------------" & vbCrLf

        RTCONV.Text = RTCONV.Text & "LONGITUDE = " & VXGMS & vbCrLf
        RTCONV.Text = RTCONV.Text & "UTM X  = " & TXTUTMX.Text & vbCrLf

        VXGMS = TXTLAG.Text & "°" & TXTLAM.Text & "'" & TXTLAS.Text & """" & " " & CStr(VVLAT)

        RTCONV.Text = RTCONV.Text & "--------------------" & vbCrLf
        RTCONV.Text = RTCONV.Text & "LATITUDE = " & VXGMS & vbCrLf
        RTCONV.Text = RTCONV.Text & "UTM Y  = " & TXTUTMY.Text & vbCrLf
        FLAGCALCULA = False

        'CALCULA B, C, N, RE, RI
        Dim VVLAT_RAD As Double
        Dim VVLON_RAD As Double
        Dim VVH As Double
        Dim VVA6 As Double
        Dim VVB6 As Double
        Dim VVF6 As Double
        Dim VVE6 As Double
        Dim VVN6 As Double
        Dim VVRE As Double
        Dim VVRI As Double
        Dim VVRJ As Double

        VVLAT_RAD = RADIANOS(VVLAT)
        VVLON_RAD = RADIANOS(VVLONG)

        VVH = 1133.95        'TESTE WGS-84 SAD-69 1133.95
        VVA6 = A
        VVB6 = B
        VVF6 = 1 / K1
        VVE6 = 2 * VVF6 - VVF6 * VVF6
        VVN6 = VVA6 / (1 - VVE6 * (Math.Sin(VVLAT_RAD) ^ 2)) 'normal

        VVRE = (VVN6 + VVH) * Math.Cos(VVLAT_RAD) * Math.Cos(VVLON_RAD)
        VVRI = (VVN6 + VVH) * Math.Cos(VVLAT_RAD) * Math.Sin(VVLON_RAD)
        VVRJ = (VVN6 * (1 - VVE6) + VVH) * Math.Sin(VVLAT_RAD)

    End Sub

    ' /////////////////////////////////////////////////////////////////////////////////////
    Private Sub CALCULA_CONVERGENCIA_FATORDEESCALA(XXLATDEC As Double,
                                                          XXLONDEC As Double,
                                                          XXNS As String,
                                                          XXEW As String)

        ' /////////////////////////////////////////////////////////////////////////////////////
        Dim GR_GRAUG As String
        ' Given signed decimal latitude and longitude, this method derives the meridian
        ' convergence and point scale factor with spherical formulas and appends both to RTCONV.
        ' The angles pass through a packed DD.MMSSsssss number on the way, with the signs taken
        ' from the letters and not from the decimal inputs.
        Dim GR_MING As String
        Dim GR_SEGG As String
        Dim GR_SEGD As String
        Dim GR_GRAUM As String
        Dim GR_MINM As String
        Dim GR_SEGMG As String
        Dim GR_SEGMD As String

        Dim XLATDEC As Double
        Dim XLODEC As Double
        Dim LATINT As Double
        Dim LONINT As Double

        Dim MERC As Integer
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

        'Convergencia meridiana
        Dim SINALCM As String

        Dim XANGDEG As Double
        Dim XGRAU As String
        Dim XMIN As String
        Dim XSEG As String

        ' //////////////////////////////////////////////////////////////////////////////////////
        ' latitude => componentes de grau/minuto/segundo
        XANGDEG = XXLATDEC                 'lbllatguid = coordenada decimal
        ' XGRAU, XMIN and XSEG are the unsigned degree, minute and second parts. XSEG keeps five
        ' decimals so the packed form below keeps 1e-5 seconds.
        XGRAU = Math.Abs(Fix(XANGDEG))     'lbllatdec insere a coordenada decimal
        ' Minutes and seconds are magnitudes of the fraction. -23.5043 gives 23, 30 and
        ' "15.48000".
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs((((XANGDEG - Fix(XANGDEG)) * 60) - Fix(((XANGDEG - Fix(XANGDEG)) * 60))) * 60), "00.00000")
        ' //////////////////////////////////////////////////////////////////////////////////////
        ' componente de grau/minuto/segundo => latitude
        ' latitude => preenche com 2 '0' a esquerda do ponto decimal
        GR_GRAUG = XGRAU
        ' The two-digit padding is required for unpacking: minute 5 must be written as "05", or it
        ' would be read back as 50.
        GR_MING = XMIN.PadLeft(2, "0"c)
        ' Whole seconds padded to two digits, then the seconds fraction scaled to five digits.
        ' "15.48000" gives "15" and "48000".
        GR_SEGG = Fix(Val(XSEG)).ToString.PadLeft(2, "0"c)
        GR_SEGD = Val(XSEG).ToString
        GR_SEGD = Fix((Val(GR_SEGD) - (Fix(Val(GR_SEGG)))) * 100000).ToString.PadLeft(5, "0"c)
        ' longitude => componentes de grau/minuto/segundo
        XANGDEG = XXLONDEC                 'lblon = coordenada decimal
        ' longitude => preenche com 2 '0'
        XGRAU = Math.Abs(Fix(XANGDEG))
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs((((XANGDEG - Fix(XANGDEG)) * 60) - Fix(((XANGDEG - Fix(XANGDEG)) * 60))) * 60), "00.00000")
        ' //////////////////////////////////////////////////////////////////////////////////////
        'preenche com 2 '0'
        GR_GRAUM = XGRAU
        GR_MINM = XMIN.PadLeft(2, "0"c)
        GR_SEGMG = Fix(Val(XSEG)).ToString.PadLeft(2, "0"c)
        GR_SEGMD = Val(XSEG).ToString
        GR_SEGMD = Fix((Val(GR_SEGMD) - (Fix(Val(GR_SEGMG)))) * 100000).ToString.PadLeft(5, "0"c)

        ' //////////////////////////////////////////////////////////////////////////////////////
        'CALCULE O PONTO CENTRAL
        XLATDEC = Val(GR_GRAUG & "." & GR_MING & GR_SEGG & GR_SEGD)
        XLODEC = Val(GR_GRAUM & "." & GR_MINM & GR_SEGMG & GR_SEGMD)
        ' The signs come from the hemisphere letters. A letter other than E/W or N/S leaves the
        ' value positive.
        If XXEW = "W" Then
            XLODEC = XLODEC * -1
        End If
        If XXEW = "E" Then
            XLODEC = XLODEC
        End If
        ' ///////////////////
        If XXNS = "N" Then
            XLATDEC = XLATDEC
        End If
        If XXNS = "S" Then
            XLATDEC = XLATDEC * -1
        End If
        ' //////////////////////////////////////////////////////////////////////////////////////
        'DDMMSS=DDD+((MMM+(SSS/60))/60)
        XSINLAT = Math.Sign(XLATDEC)
        ' Unpacks the value. For 23.30155: XGLAT = 23, XMLAT = 30 and XSLAT ≈ 15.5, so LATINT ≈
        ' 23.50431.
        XVALLAT = XLATDEC * XSINLAT
        ' Unpacks degrees, then minutes, then seconds by shifting two digits at a time. Int and
        ' Fix agree here because the value is already non-negative.
        XGLAT = Int(XVALLAT)
        XRESLAT = (XVALLAT - XGLAT) * 100
        XMLAT = Int(XRESLAT)
        XSLAT = (XRESLAT - XMLAT) * 100

        XSINLON = Math.Sign(XLODEC)
        XVALLON = XLODEC * XSINLON
        XGLON = Int(XVALLON)
        XRESLON = (XVALLON - XGLON) * 100
        XMLON = Int(XRESLON)
        XSLON = (XRESLON - XMLON) * 100
        'LATITUDE
        LATINT = (XGLAT + (XMLAT / 60) + (XSLAT / 3600)) * XSINLAT
        'LONGITUDE
        LONINT = (XGLON + (XMLON / 60) + (XSLON / 3600)) * XSINLON
        'BIFURCACAO PARA DETERMINAR FUSO E MC
        MERC = CInt(Int(LONINT / 6) * 6 + 3)
        FUSO = CInt(Fix(MERC / 6) + 31)


        Dim K0 As Double = 0.9996
        Dim K1 As Double = 1
        Dim COSLAT As Double = Math.Cos(RADIANOS(LATINT))
        ' Spherical scale factor k0 / sqrt(1 - (cos phi * sin dlambda)^2). At -23.5 latitude and
        ' 1.5 west of the meridian: 0.9996 / 0.999712 ≈ 0.999888.
        FE = K0 / Math.Sqrt(K1 - (COSLAT * Math.Sin(RADIANOS(LONINT - MERC))) ^ 2)
        ' //////////////////////////////////////////////////////////////////////////////////////

        CM = (LONINT - MERC) * Math.Sin(RADIANOS(LATINT))

        ' //////////////////////////////////////////////////////////////////////////////////////
        'convergencia meridiana - cm
        If CM < 0 Then
            ' CM above is dlambda * sin(phi) in degrees. At -23.5 latitude, 1.5 west of the
            ' meridian, it is about +0.598. The sign is kept in SINALCM, since the parts below are
            ' absolute.
            SINALCM = "-"
        Else
            SINALCM = "+"
        End If

        ' Splits the magnitude of CM into degrees, minutes and seconds, with SINALCM in front.
        ' 0.598 gives "+0°35'52.800"".
        XANGDEG = CM
        XGRAU = Math.Abs(Fix(XANGDEG))            'grau = CHR$(176)
        XMIN = Math.Abs(Fix((XANGDEG - Fix(XANGDEG)) * 60))
        XSEG = Format(Math.Abs((((XANGDEG - Fix(XANGDEG)) * 60) - Fix(((XANGDEG - Fix(XANGDEG)) * 60))) * 60), "00.000")
        VVCM = SINALCM & XGRAU & "°" & XMIN & "'" & XSEG & """" & " "
        RTCONV.Text = RTCONV.Text & "--------------------" & vbCrLf
        RTCONV.Text = RTCONV.Text & "Convergência Meridiana = " & VVCM & vbCrLf
        ' //////////////////////////////////////////////////////////////////////////////////////
        'fator de escala = fe
        VVFE = Format(FE, "#0.00000000")

        RTCONV.Text = RTCONV.Text & "--------------------" & vbCrLf
        RTCONV.Text = RTCONV.Text & "Fator de Escala K = " & VVFE & vbCrLf
        RTCONV.Text = RTCONV.Text & "--------------------" & vbCrLf

    End Sub

    ''' <summary>
    ''' SelectedIndex is -1 when the text matches no item, and then no datum branch in either
    ''' conversion sets the axes.
    ''' </summary>
    Private Sub ComboBox2_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles ComboBox2.TextChanged
        IDATUM = ComboBox2.SelectedIndex
    End Sub

    Private Sub ComboBox4_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles ComboBox4.TextChanged
        IHE = ComboBox4.SelectedIndex
    End Sub

    Private Sub ComboBox5_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles ComboBox5.TextChanged
        ILX = ComboBox5.SelectedIndex
    End Sub

    Private Sub ComboBox6_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles ComboBox6.TextChanged
        ILY = ComboBox6.SelectedIndex
    End Sub

    ''' <summary>
    ''' Code 0 is stored before the form closes, so the next Load skips the switch to the UTM to
    ''' geographic direction.
    ''' </summary>
    Private Sub CMDSAIR_Click(eventSender As Object, eventArgs As EventArgs) Handles CMDSAIR.Click
        XTIPO = 0
        GR_VAR_REGX()

        Me.Close()  'Descarrega o formulario

    End Sub

    ''' <summary>
    ''' Registry read. If the MICREG key is absent, OpenSubKey returns Nothing and GetValue throws.
    ''' A missing VXTIPO becomes 0 through CInt(Nothing), and missing UTM values become "123" and
    ''' "456".
    ''' </summary>
    Private Sub LE_VAR_REGX()

        K_MICREG = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MICREG)
        XTIPO = CInt(K_MICREG.GetValue("VXTIPO"))
        XUTMX = K_MICREG.GetValue("VXUTMX", "123").ToString
        XUTMY = K_MICREG.GetValue("VXUTMY", "456").ToString
        K_MICREG.Close()

    End Sub

    ''' <summary>
    ''' The key is opened writable so that SetValue succeeds. XTIPO is stored as a DWord and the UTM
    ''' values as strings.
    ''' </summary>
    Private Sub GR_VAR_REGX()

        K_MICREG = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MICREG, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        K_MICREG.SetValue("VXTIPO", XTIPO, Microsoft.Win32.RegistryValueKind.DWord)   '0=VAZIO / INCIO
        K_MICREG.SetValue("VXUTMX", XUTMX, Microsoft.Win32.RegistryValueKind.String)  '0=VAZIO / INCIO
        K_MICREG.SetValue("VXUTMY", XUTMY, Microsoft.Win32.RegistryValueKind.String)  '0=VAZIO / INCIO
        K_MICREG.Close()

    End Sub

    Private Sub TXTUTMX_BeforeUpdate(Cancel As Boolean)

        ' Val reads only the leading number, so "12a" becomes "12.000" and empty text becomes
        ' "0.000".
        TXTUTMX.Text = Format(Val(TXTUTMX.Text), "0.000")

    End Sub

    Private Sub TXTUTMY_BeforeUpdate(Cancel As Boolean)

        TXTUTMY.Text = Format(Val(TXTUTMY.Text), "0.000")

    End Sub

    ''' <summary>
    ''' Any edit to a UTM box while no calculation is writing clears the geographic boxes and
    ''' hemisphere combos, so stale results cannot be mistaken for the new input.
    ''' </summary>
    Private Sub TXTUTMX_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles TXTUTMX.TextChanged

        If FLAGCALCULA = False Then
            TXTLOG.Text = ""
            TXTLOM.Text = ""
            TXTLOS.Text = ""
            TXTLAG.Text = ""
            TXTLAM.Text = ""
            TXTLAS.Text = ""
            ComboBox5.Text = ""
            ComboBox6.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Same clearing as for TXTUTMX, applied to the northing box.
    ''' </summary>
    Private Sub TXTUTMY_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles TXTUTMY.TextChanged

        If FLAGCALCULA = False Then
            TXTLOG.Text = ""
            TXTLOM.Text = ""
            TXTLOS.Text = ""
            TXTLAG.Text = ""
            TXTLAM.Text = ""
            TXTLAS.Text = ""
            ComboBox5.Text = ""
            ComboBox6.Text = ""
        End If

    End Sub

    Private Sub BTMARCAPT_Click(sender As Object, e As EventArgs) Handles BTMARCAPT.Click
        ' Code 3. This button is enabled only after a geographic to UTM run, so the saved XUTMX
        ' and XUTMY hold that result.
        XTIPO = 3
        GR_VAR_REGX()

        Me.Close()  'Descarrega o formulario
    End Sub

    Private Sub BTSELEPT_Click(sender As Object, e As EventArgs) Handles BTSELEPT.Click
        ' Code 1. On the next Load this code switches the form to the UTM to geographic direction.
        XTIPO = 1
        GR_VAR_REGX()

        Me.Close()  'Descarrega o formulario
    End Sub

    Private Sub BTINDIPT_Click(sender As Object, e As EventArgs) Handles BTINDIPT.Click
        ' Code 2. Like code 1, it makes the next Load open in the UTM to geographic direction with
        ' the saved UTM values.
        XTIPO = 2
        GR_VAR_REGX()

        Me.Close()  'Descarrega
    End Sub

    ''' <summary>
    ''' Radians to degrees, with pi taken as 4 * Atan(1). For example, pi gives 180.
    ''' </summary>
    Private Function GRAUS(ByRef ANGR As Double) As Double

        GRAUS = ANGR * (180 / (4 * Math.Atan(1)))

    End Function

    ''' <summary>
    ''' Degrees to radians. For example, 180 gives pi. The convergence and scale factor step uses
    ''' this for its sines and cosines.
    ''' </summary>
    Private Function RADIANOS(ByRef ANGG As Double) As Double

        RADIANOS = ANGG * (4 * Math.Atan(1) / 180)

    End Function

    ''' <summary>
    ''' Packs decimal degrees into GG.MMSS notation, applying the sign to the whole result. 23.5043
    ''' gives Gra 23, minutes 30.258, Min 30, Seg 15.48, and a result of 23 + 0.30 + 0.001548 =
    ''' 23.301548. It also overwrites the field PI.
    ''' </summary>
    Public Function DEGGMS(AngDeg As Double) As Double
        '------------------------------------------------------------------------------
        ' DegGMS : Função para converter ângulos em graus sexagesimal na notação GG.MMSSSS
        '
        ' Argumento:
        ' AngDeg [Double] Ângulo em grau decimal ou sexagesimal.
        '
        ' Retorno:
        ' RadDeg [Double] Ângulo em grau sexagesimal.
        '------------------------------------------------------------------------------

        'Definições de variáveis locais
        Dim Sinal As Integer

        'DEGMMSS
        Dim Gra, Min, Seg, TTT As Double

        ' ///////////////////////////////////////////
        'DEFINE O SINAL
        Sinal = Math.Sign(AngDeg)

        ' ///////////////////////////////////////////
        'TRABALHA COM O MÓDULO DO ÂNGULO
        AngDeg = AngDeg * Sinal

        'DEFINE O VALOR DE PI()
        PI = 4 * Math.Atan(1)

        'VALOR FIXO("TRUNCA a casas decimais")
        TTT = Math.Round(AngDeg, 9)

        ' //////////////////////////////////////////////////////////////////////////////////////
        'CONVERTE O ÂNGULO ESCOLHIDO
        'PARTE INTEIRA(FIXA)
        Gra = Fix(TTT)
        'PARTE DO MINUTO
        TTT = Math.Round(((TTT - Gra) * 60), 7)
        If TTT >= 60 Then
            TTT = TTT - 60
        End If
        Min = Fix(TTT)
        'PARTE DO SEGUNDO
        If Min >= 60 Then
            Min = Min - 60
            Gra = Gra + 1
        End If
        ' Seconds come from the rounded minute value, so small binary noise does not turn 30.258
        ' into 30.2579999.
        Seg = ((TTT - Min) * 60)
        ' Seconds that round to 60 carry into the minute, and a minute of 60 in turn carries into
        ' the degree.
        If Math.Round(Seg, 5) >= 60 Then
            Seg = 60 - Math.Round(Seg, 5)
            Min = Min + 1
            If Min >= 60 Then
                Min = Min - 60
                Gra = Gra + 1
            End If
        End If
        ' ////////////////////////////////////////////////////////////
        'CONVERTE PARA GRAU SEXAGESIMAL
        DEGGMS = (Gra + (Min / 100) + (Seg / 10000)) * Sinal

    End Function

    ''' <summary>
    ''' The reverse of DEGGMS: it unpacks GG.MMSS into decimal degrees. 23.301548 gives Gra 23, Min
    ''' 30, Seg 15.48, and a result of 23 + 0.5 + 0.0043 = 23.5043.
    ''' </summary>
    Public Function GMSDEG(AngGMS As Double) As Double
        '------------------------------------------------------------------------------
        ' DegGMS : Função para converter ângulos em graus sexagesimal na notação GG.MMSSSS
        '
        ' Argumento:
        ' AngDeg [Double] Ângulo em grau decimal ou sexagesimal.
        '
        ' Retorno:
        ' RadDeg [Double] Ângulo em grau sexagesimal.
        '------------------------------------------------------------------------------

        'Definições de variáveis locais
        Dim Sinal As Integer

        'DEGMMSS
        Dim Gra, Min, Seg, TTT As Double

        ' Like DEGGMS, it assigns the field PI, which the conversion routines use afterwards.
        PI = 4 * Math.Atan(1)
        ' ///////////////////////////////////////////
        'DEFINE O SINAL
        Sinal = Math.Sign(AngGMS)
        ' //////////////////////////////////////////////////////////////////////////////////////
        'TRABALHA COM O MÓDULO DO ÂNGULO
        AngGMS = AngGMS * Sinal
        ' //////////////////////////////////////////////////////////////////////////////////////
        'CONVERTE O ÂNGULO ESCOLHIDO
        'PARTE INTEIRA(FIXA)
        TTT = AngGMS
        Gra = Fix(TTT)

        'PARTE DO MINUTO
        TTT = Math.Round(((TTT - Gra) * 100), 14)

        ' The minute value was rounded to 14 places just before, so 0.301548 * 100 gives 30 here
        ' rather than 29 from a value just below 30.
        Min = Fix(TTT)
        'PARTE DO SEGUNDO
        Seg = (TTT - Min) * 100
        'CONVERTE PARA GRAU SEXAGESIMAL
        GMSDEG = (Gra + (Min / 60) + (Seg / 3600)) * Sinal
    End Function

    ''' <summary>
    ''' Uses ln((1 + x) / (1 - x)) / 2. The argument must lie strictly between -1 and 1.
    ''' </summary>
    Public Function ATanH(ByVal value As Double) As Double
        ATanH = Math.Log((1 + value) / (1 - value)) / 2
    End Function

    ''' <summary>
    ''' ln(x + sqrt(x^2 + 1)) is defined for every real x, and asinh(0) = 0. CALCULA_GEOUTM uses it
    ''' for the isometric latitude and for eta'.
    ''' </summary>
    Public Function ASinH(ByVal value As Double) As Double
        ASinH = Math.Log(value + Math.Sqrt(value * value + 1))
    End Function

    ' ////////////////////////////////////////////////////////////////////////////////////
    '                           FUSO UTM
    ' ////////////////////////////////////////////////////////////////////////////////////

    Private Sub ComboBox7_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox7.SelectedIndexChanged
        ' Shows the UTM zone of the chosen central meridian, with its sign taken from ComboBox3.
        Dim VVMC As Integer

        ' The combo text is converted to Integer implicitly, and text that is not a number throws.
        VVMC = ComboBox7.Text
        'LONG MERIDIANO CENTRAL NEGATIVO (-75 = 180 - 105   -93 = 180 - 273 )
        If ComboBox3.Text = "W" Then
            VVMC = VVMC * -1
        End If

        ' Int rounds down. 45 W gives Int(-7.5) + 31 = 23, 75 W gives Int(-12.5) + 31 = 18, and 33
        ' E gives Int(5.5) + 31 = 36.
        TXTFUSO.Text = Int(VVMC / 6) + 31

    End Sub
End Class
