' Exposes Lisp-callable functions to the CAD host for survey geodesy. They convert between
' geographic coordinates and UTM or a regional transverse Mercator grid, shift positions between
' datums and format angles. Smaller helpers open a web map, fetch a web response, download a file
' or put a rotated image on the clipboard. The conversion entry points store their arguments
' largely in class fields and call a private CONV_ routine, which writes its answers back into
' fields; the entry point then packs those fields into the returned ResultBuffer, so a routine's
' outputs stay in the fields until the next call overwrites them. FCUTMGEO3 and FCGEOUTM3 instead
' hand the work to an external batch script through text files, and angles travel either as
' decimal degrees or in a packed D.MMSS form written by DEGGMS and read by GMSDEG.
Option Compare Text

Imports GrxCAD.ApplicationServices
Imports GrxCAD.DatabaseServices
Imports GrxCAD.EditorInput
Imports GrxCAD.Runtime

Imports System.IO
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Registered with the CAD host as an extension application, so its LispFunction methods can be
''' called from Lisp; arguments arrive as a ResultBuffer and results go back as one. Throughout,
''' code 5001 is paired with Double values, 5003 with Integer values and 5005 with strings.
''' </summary>
Public Class ClassFCDATUM
    Implements IExtensionApplication
    Private ed As Editor

    ''' <summary>
    ''' Status returned by the batch-script conversions: 1 when the output file was read and split,
    ''' 0 when any step threw.
    ''' </summary>
    Dim RETCOD As Integer

    ''' <summary>
    ''' Datum selector. The CONV_ routines use it as an index 0–5 into their ellipsoid tables, while
    ''' FXDATUM reads values 3–16, so the same number can mean different things on the two paths.
    ''' </summary>
    Dim IDAT As Integer
    ''' <summary>
    ''' Source and target selectors for the datum shifts in CONV_DATUM, CONV_DATUM2 and CONV_DATUMX.
    ''' </summary>
    Dim IDAT1, IDAT2 As Integer

    ''' <summary>
    ''' IMEC is a requested central-meridian magnitude, with 0 meaning derive it from the longitude;
    ''' MC holds the central meridian in whole degrees, as input or as result.
    ''' </summary>
    Dim IMEC As Integer, MC As Integer

    ''' <summary>
    ''' Decimal degrees. The plain names serve the grid conversions; the 1 and 2 variants are the
    ''' source and target of a datum shift.
    ''' </summary>
    Dim LATGR, LAT1GR, LAT2GR As Double
    Dim LONGR, LON1GR, LON2GR As Double

    ''' <summary>
    ''' Heights for the datum shifts, in the same metres as the ellipsoid axes and translations,
    ''' since ALT2 is ALT1 plus a metric correction.
    ''' </summary>
    Dim ALT, ALT1, ALT2 As Double

    Dim LATGMS, LAT1GMS, LAT2GMS As String
    Dim LONGMS, LON1GMS, LON2GMS As String

    ''' <summary>
    ''' Grid northing and easting in metres, written by CONV_GEOUTM and CONV_GEOUTM2 and read by
    ''' CONV_UTMGEO; GEON and GEOE are the inputs FCGEOUTM3 writes to its file.
    ''' </summary>
    Dim UTMN, UTME, GEON, GEOE As Double
    ''' <summary>
    ''' CM is the meridian convergence in packed D.MMSS; RTMN and RTME are regional grid
    ''' coordinates, either results of CONV_GEORTM or inputs to CONV_RTMGEO.
    ''' </summary>
    Dim CM, RTMN, RTME As Double


    ''' <summary>
    ''' Code string set by FXDATUM from IDAT and passed as the batch script's whole argument.
    ''' </summary>
    Private XDATUM As String
    ''' <summary>
    ''' Folder prefix for the batch scripts and their files; it is concatenated without a separator,
    ''' so it must end with one.
    ''' </summary>
    Private XDRV As String

    Dim ARQTXT As String
    ''' <summary>
    ''' Text tokens read from the batch output files; VVUTMX and VVUTMY are turned into reals with
    ''' Val before returning.
    ''' </summary>
    Dim VVLON, VVLAT, VVUTMX, VVUTMY As String
    Dim LINHA As String
    Dim NS, EW As String
    ''' <summary>
    ''' Decimal-degree results of CONV_UTMGEO2 and CONV_RTMGEO; VVCM is a convergence in decimal
    ''' degrees (not packed) and VVFE a point scale factor, both from
    ''' CALCULA_CONVERGENCIA_FATORDEESCALA.
    ''' </summary>
    Dim VVLATDEC, VVLONDEC, VVCM, VVFE As Double
    Dim VVNS, VVEW As String
    Dim VVLATGMS1, VVLATGMS2 As String
    Dim VVLONGMS1, VVLONGMS2 As String
    Dim ASE2 As Double = 6378137.0
    Dim BSE2 As Double = 6356752.3142
    ''' <summary>
    ''' Field initializers run in declaration order, so ASE2 and BSE2 are already set here; (6378137
    ''' − 6356752.3142)/6378137 ≈ 1/298.257.
    ''' </summary>
    Dim FSE2 As Double = (ASE2 - BSE2) / ASE2
    Dim ASE3 As Double = 6378137.0
    Dim BSE3 As Double = 6356752.31414
    Dim FSE3 As Double = (ASE3 - BSE3) / ASE3


    ''' <summary>
    ''' Nothing is prepared on load; every routine sets up its own values per call.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize

    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

    ''' <summary>
    ''' Opens a web map in the default browser with a marker at the point given by the two string
    ''' arguments. It returns 1 when the shell accepted the request, or 0 after a message box when
    ''' starting it threw.
    ''' </summary>
    <LispFunction("FCUMAP")>
    Function FCUMAP(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As TypedValue() = rbfArgs.AsArray
        Dim textoA As String = CType(rb.GetValue(0), TypedValue).Value
        Dim textoB As String = CType(rb.GetValue(1), TypedValue).Value

        Dim SFLAG As Integer

        Try
            Dim cSTRURL As String = "https://org.maps.example/apps/Embed/index.html?webmap=YOUR_WEBMAP_ID"
            cSTRURL = cSTRURL + "&zoom=true&previewImage=false&scale=true&search=true&searchextent=true&legendlayers=true&disable_scroll=false&theme=light"

            ' The strings go into the marker parameter as given, joined by a semicolon and
            ' followed by a fixed label; nothing is URL-encoded, so callers must pass text that is
            ' already valid in a URL.
            cSTRURL = cSTRURL + "&marker=" + textoA + ";" + textoB
            cSTRURL = cSTRURL + ";;Ponto%20Indicado;;TOPOCAD2000"

            Dim oInfo As New ProcessStartInfo

            oInfo.FileName = cSTRURL
            ' With shell execution the URL itself serves as the file name, so the system's
            ' registered handler for the link opens it.
            oInfo.UseShellExecute = True
            oInfo.CreateNoWindow = True
            oInfo.WindowStyle = ProcessWindowStyle.Maximized

            Process.Start(oInfo)

            SFLAG = 1

        Catch

            SFLAG = 0
            MsgBox("***MAPA NÃO PODE SER ABERTO***")

        End Try

        Return New ResultBuffer(New TypedValue(5003, SFLAG))
    End Function


    ''' <summary>
    ''' Maps IDAT to the code string passed to the batch scripts. Only selectors 3 to 16 have a
    ''' code; any other value, including 0–2, leaves XDATUM empty, and the script then runs with an
    ''' empty argument. Each test checks a distinct value, so at most one assignment happens.
    ''' </summary>
    Public Sub FXDATUM()

        XDATUM = ""

        If IDAT = 3 Then
            XDATUM = "31983"
        End If

        If IDAT = 4 Then
            XDATUM = "27493"
        End If

        If IDAT = 5 Then
            XDATUM = "3763"
        End If

        If IDAT = 6 Then
            XDATUM = "27561"
        End If

        If IDAT = 7 Then
            XDATUM = "3942"
        End If

        If IDAT = 8 Then
            XDATUM = "3943"
        End If

        If IDAT = 9 Then
            XDATUM = "3944"
        End If

        If IDAT = 10 Then
            XDATUM = "3945"
        End If

        If IDAT = 11 Then
            XDATUM = "3946"
        End If

        If IDAT = 12 Then
            XDATUM = "3947"
        End If

        If IDAT = 13 Then
            XDATUM = "3948"
        End If

        If IDAT = 14 Then
            XDATUM = "3949"
        End If

        If IDAT = 15 Then
            XDATUM = "3950"
        End If

        If IDAT = 16 Then
            XDATUM = "2154"
        End If

    End Sub

    ''' <summary>
    ''' Lisp args: XDRV, datum selector, northing text and easting text. Converts a grid point
    ''' through the external batch script and returns latitude and longitude as strings plus a
    ''' status of 1, or "0", "0" and 0 when any step throws.
    ''' </summary>
    <LispFunction("FCUTMGEO3")>
    Function FCUTMGEO3(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        ' These locals shadow the Double fields of the same names, so the text values never reach
        ' the fields.
        Dim UTMN, UTME As String
        XDRV = CType(rb.GetValue(0), TypedValue).Value
        IDAT = CType(rb.GetValue(1), TypedValue).Value
        UTMN = CType(rb.GetValue(2), TypedValue).Value
        UTME = CType(rb.GetValue(3), TypedValue).Value

        ' Decimal commas become points, so "7395000,25" is written as "7395000.25" whatever
        ' separator the caller used.
        UTMN = UTMN.Replace(",", ".")
        UTME = UTME.Replace(",", ".")

        Try
            ' FXDATUM reads the IDAT field, so it must run after IDAT is stored from the
            ' arguments.
            Call FXDATUM()

            ' The file is created or overwritten and holds one line, "N E", with no line
            ' terminator.
            ARQTXT = XDRV + "GDAL\\" + "UTMGEO-UTM.TXT"
            Dim sw As New StreamWriter(ARQTXT)
            LINHA = UTMN + " " + UTME
            sw.Write(LINHA)
            sw.Close()

            ' RETCOD is set before the script runs and the script's exit code is not examined, so
            ' success means only that the output file could later be read and split.
            RETCOD = 1
            Dim cSTRBAT As String = XDRV + "GDAL-UTMGEO.BAT"
            Dim oInfo As New ProcessStartInfo(cSTRBAT, XDATUM)
            oInfo.CreateNoWindow = True
            oInfo.WindowStyle = ProcessWindowStyle.Hidden

            Dim oProcess As Process = Process.Start(oInfo)
            ' WaitForExit blocks the host until the script ends, so the output file is complete
            ' before it is opened.
            oProcess.WaitForExit()

            ARQTXT = XDRV + "GDAL\\" + "UTMGEO-GEOX.TXT"

            Dim sr As New StreamReader(ARQTXT)
            ' Only the first line is read and it is split on single spaces. The first token
            ' becomes longitude and the second latitude; an empty file gives Nothing and a
            ' one-token line has no second element, and both throw into the Catch.
            LINHA = sr.ReadLine()
            sr.Close()
            Dim Aval() As String
            Aval = LINHA.Split(" ")
            VVLON = Aval(0)
            VVLAT = Aval(1)
        Catch
            RETCOD = 0
            VVLON = "0"
            VVLAT = "0"
        End Try

        ' Latitude is returned before longitude, the reverse of the order in the file.
        Return New ResultBuffer(New TypedValue(5005, VVLAT), New TypedValue(5005, VVLON), New TypedValue(5003, RETCOD))
    End Function

    ''' <summary>
    ''' Lisp args: XDRV, datum selector, then two numbers written to GEOUTM-GEO.TXT in that order.
    ''' Returns VVUTMY and VVUTMX as reals and 1, or zeros and 0 on failure.
    ''' </summary>
    <LispFunction("FCGEOUTM3")>
    Function FCGEOUTM3(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        XDRV = CType(rb.GetValue(0), TypedValue).Value
        IDAT = CType(rb.GetValue(1), TypedValue).Value
        GEOE = CType(rb.GetValue(2), TypedValue).Value
        GEON = CType(rb.GetValue(3), TypedValue).Value

        Try
            Call FXDATUM()

            ARQTXT = XDRV + "GDAL\\" + "GEOUTM-GEO.TXT"
            Dim sw As New StreamWriter(ARQTXT)
            ' InvariantCulture always writes a point, so 45.5 stays "45.5" even under a culture
            ' that would write "45,5".
            LINHA = GEOE.ToString(Globalization.CultureInfo.InvariantCulture) + " " + GEON.ToString(Globalization.CultureInfo.InvariantCulture)
            sw.Write(LINHA)
            sw.Close()

            RETCOD = 1
            Dim cSTRBAT As String = XDRV + "GDAL-GEOUTM.BAT"
            Dim oInfo As New ProcessStartInfo(cSTRBAT, XDATUM)
            oInfo.CreateNoWindow = True
            oInfo.WindowStyle = ProcessWindowStyle.Hidden

            Dim oProcess As Process = Process.Start(oInfo)
            oProcess.WaitForExit()

            ' The first output token goes to VVUTMX and the second to VVUTMY; on failure both
            ' become "0".
            ARQTXT = XDRV + "GDAL\\" + "GEOUTM-UTMX.TXT"

            Dim sr As New StreamReader(ARQTXT)
            LINHA = sr.ReadLine()
            sr.Close()
            Dim Aval() As String
            Aval = LINHA.Split(" ")
            VVUTMX = Aval(0)
            VVUTMY = Aval(1)
        Catch
            RETCOD = 0
            VVUTMX = "0"
            VVUTMY = "0"
        End Try

        ' Val reads a point as decimal separator in every culture and stops at the first character
        ' it cannot use, so "7395000.25" gives 7395000.25 and "0" gives 0.
        Return New ResultBuffer(New TypedValue(5001, Val(VVUTMY)), New TypedValue(5001, Val(VVUTMX)), New TypedValue(5003, RETCOD))
    End Function


    ''' <summary>
    ''' Lisp args: datum selector 0–5, easting, northing, central-meridian magnitude, hemisphere
    ''' letter and E/W letter. Returns latitude, longitude, convergence and scale factor as reals.
    ''' </summary>
    <LispFunction("FCUTMGEO2")>
    Function FCUTMGEO2(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT = CType(rb.GetValue(0), TypedValue).Value
        UTME = CType(rb.GetValue(1), TypedValue).Value
        UTMN = CType(rb.GetValue(2), TypedValue).Value
        MC = CType(rb.GetValue(3), TypedValue).Value
        NS = CType(rb.GetValue(4), TypedValue).Value
        EW = CType(rb.GetValue(5), TypedValue).Value


        CONV_UTMGEO2(IDAT, UTME, UTMN, MC, NS, EW)

        ' Must follow the conversion, because it reads the VVLATDEC and VVLONDEC that CONV_UTMGEO2
        ' has just written.
        Call CALCULA_CONVERGENCIA_FATORDEESCALA(VVLATDEC, VVLONDEC, NS, EW)

        Return New ResultBuffer(New TypedValue(5001, VVLATDEC), New TypedValue(5001, VVLONDEC), New TypedValue(5001, VVCM), New TypedValue(5001, VVFE))

    End Function


    ''' <summary>
    ''' Inverts the transverse Mercator projection with the series in the third flattening n. The
    ''' grid point is scaled to normalised coordinates ξ and η, an inverse trigonometric series
    ''' gives the conformal coordinates ξ′ and η′, and those give the longitude offset and τ′, the
    ''' tangent of the conformal latitude. Newton steps then recover τ = tan φ. Results go to
    ''' VVLONDEC and VVLATDEC in decimal degrees.
    ''' </summary>
    Private Sub CONV_UTMGEO2(ByVal XIDATUM As Integer, ByVal XUTME As Double, ByVal XUTMN As Double, ByVal XMC As Integer, ByVal XNS As String, ByVal XEW As String)

        Dim TN, TE As Double
        Dim TMC As Integer
        Dim SINAL_NS As Integer

        TN = XUTMN
        TE = XUTME

        TMC = XMC
        ' Option Compare Text makes these tests case-insensitive, so "w" also negates. Any other
        ' letter leaves TMC positive; the E branch multiplies by 1 and changes nothing.
        If (XEW = "W") Then
            TMC = TMC * (-1)
        End If

        If (XEW = "E") Then
            TMC = TMC * (1)
        End If

        ' If XNS is neither N nor S, SINAL_NS stays 0 and the southern branches below are taken.
        If (XNS = "N") Then
            SINAL_NS = 1
        End If
        If (XNS = "S") Then
            SINAL_NS = -1
        End If

        ' Selectors outside 0–5 leave A and B at 0, so B/A is 0/0 = NaN and every result becomes
        ' NaN.
        Dim A, B As Double

        'SAD69
        If XIDATUM = 0 Then
            A = 6378160.0
            B = 6356774.71919531
        End If

        'Corrego
        If XIDATUM = 1 Then
            A = 6378388.0
            B = 6356911.94612795
        End If

        'WGS84
        If XIDATUM = 2 Then
            A = 6378137.0
            B = 6356752.31424518
        End If

        'SIRGAS2000
        If XIDATUM = 3 Then
            A = 6378137.0
            B = 6356752.31414036
        End If

        'Hayford/International
        If XIDATUM = 4 Then
            A = 6378388.0
            B = 6356911.9
        End If

        'GRS80
        If XIDATUM = 5 Then
            A = 6378137.0
            B = 6356752.3141
        End If

        ' ECC_1 is the first eccentricity e = √(1 − b²/a²); K0 and FE are the UTM scale factor and
        ' false easting.
        Dim ECC_1 As Double = Sqrt(1 - (B / A) ^ 2)
        Dim K0 As Double = 0.9996
        Dim FE As Double = 500000

        ' XN is n = (a − b)/(a + b), about 0.0016792 for a = 6378137 and b = 6356752.31424518.
        ' AREC is the rectifying radius, the length that turns a normalised ξ back into metres
        ' along the meridian.
        Dim XN As Double = (A - B) / (A + B)
        Dim AREC As Double = A / (1 + XN) * (1 + 0.25 * XN ^ 2 + 0.015625 * XN ^ 4 + 0.00390625 * XN ^ 6 + 0.00152587890625 * XN ^ 8 + 0.0007476806640625 * XN ^ 10)

        ' BT1 to BT7 are the coefficients of the inverse series, each a polynomial in n cut at
        ' n^10; BTk multiplies the terms in 2k·ξ and 2k·η below.
        Dim BT1 As Double = 0.5 * XN - 0.6666666666666666 * XN ^ 2 + 0.3854166666666667 * XN ^ 3 - 0.002777777777777778 * XN ^ 4 - 0.158203125 * XN ^ 5 + 0.15905919312169312 * XN ^ 6 - 0.13967600343088624 * XN ^ 7 + 0.11728137696050643 * XN ^ 8 - 0.07564682993845204 * XN ^ 9 + 0.031220110524583594 * XN ^ 10
        Dim BT2 As Double = 0.020833333333333332 * XN ^ 2 + 0.06666666666666667 * XN ^ 3 - 0.3034722222222222 * XN ^ 4 + 0.4380952380952381 * XN ^ 5 - 0.2890188388723545 * XN ^ 6 + 0.04285796957671958 * XN ^ 7 + 0.07104472954787625 * XN ^ 8 - 0.0825257127682723 * XN ^ 9 + 0.10655334542825998 * XN ^ 10
        Dim BT3 As Double = 0.035416666666666666 * XN ^ 3 - 0.04404761904761905 * XN ^ 4 - 0.046651785714285715 * XN ^ 5 + 0.06138668430335097 * XN ^ 6 + 0.15952069210207231 * XN ^ 7 - 0.3639893916847042 * XN ^ 8 + 0.26628241074442655 * XN ^ 9 - 0.04074740799829801 * XN ^ 10
        Dim BT4 As Double = 0.02726314484126984 * XN ^ 4 - 0.021825396825396824 * XN ^ 5 - 0.11439745921516754 * XN ^ 6 + 0.1869933461600128 * XN ^ 7 + 0.042295589017865495 * XN ^ 8 - 0.24099671496199274 * XN ^ 9 - 0.017036401873367607 * XN ^ 10
        Dim BT5 As Double = 0.02841641865079365 * XN ^ 5 - 0.027268468414301746 * XN ^ 6 - 0.1253518412047058 * XN ^ 7 + 0.1838313515830877 * XN ^ 8 + 0.20204924280973116 * XN ^ 9 - 0.5153270518502853 * XN ^ 10
        Dim BT6 As Double = 0.03233083094085698 * XN ^ 6 - 0.031533210231126894 * XN ^ 7 - 0.17070029912733595 * XN ^ 8 + 0.2501531511367821 * XN ^ 9 + 0.3279611048084538 * XN ^ 10
        Dim BT7 As Double = 0.03973552796306703 * XN ^ 7 - 0.03993272440972094 * XN ^ 8 - 0.23917275861375797 * XN ^ 9 + 0.34215442318796035 * XN ^ 10

        Dim XI0 As Double
        ' In the south the 10,000,000 m false northing is removed and the sign flipped, so ξ is a
        ' positive distance from the equator in both hemispheres; N = 7,400,000 gives 2,600,000 m
        ' before scaling.
        If SINAL_NS = 1 Then
            XI0 = TN / (K0 * AREC)
        Else
            XI0 = (10000000.0 - TN) / (K0 * AREC)
        End If

        ' η is the offset from the 500,000 m false easting, scaled the same way and negative west
        ' of the central meridian.
        Dim ETA0 As Double = (TE - FE) / (K0 * AREC)

        ' Both sums use only the starting ξ and η; a single subtraction gives ξ′ and η′, with no
        ' iteration.
        Dim XI1 As Double = XI0 - (BT1 * Sin(2 * XI0) * Cosh(2 * ETA0) + BT2 * Sin(4 * XI0) * Cosh(4 * ETA0) + BT3 * Sin(6 * XI0) * Cosh(6 * ETA0) + BT4 * Sin(8 * XI0) * Cosh(8 * ETA0) + BT5 * Sin(10 * XI0) * Cosh(10 * ETA0) + BT6 * Sin(12 * XI0) * Cosh(12 * ETA0) + BT7 * Sin(14 * XI0) * Cosh(14 * ETA0))
        Dim ETA1 As Double = ETA0 - (BT1 * Cos(2 * XI0) * Sinh(2 * ETA0) + BT2 * Cos(4 * XI0) * Sinh(4 * ETA0) + BT3 * Cos(6 * XI0) * Sinh(6 * ETA0) + BT4 * Cos(8 * XI0) * Sinh(8 * ETA0) + BT5 * Cos(10 * XI0) * Sinh(10 * ETA0) + BT6 * Cos(12 * XI0) * Sinh(12 * ETA0) + BT7 * Cos(14 * XI0) * Sinh(14 * ETA0))

        ' τ′ comes from ξ′ and η′, and λ is the longitude offset from the central meridian in
        ' radians; Atan of sinh η′/cos ξ′ lies within ±90°.
        Dim TAU1 As Double = Sin(XI1) / Sqrt(Sinh(ETA1) ^ 2 + Cos(XI1) ^ 2)
        Dim LAMBDA1 As Double = Atan(Sinh(ETA1) / Cos(XI1))

        'Newton-Raphson iterations for the latitude
        Dim TAU_0 As Double = TAU1
        ' Each step evaluates f(τ) = τ′(τ) − TAU1 and its derivative to solve for τ = tan φ. There
        ' are seven fixed steps and no convergence test. At the equator TAU_0 is 0, and ATanH
        ' then receives 0.
        Dim SIG0 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_0 / Sqrt(1 + TAU_0 ^ 2)))
        ' SIG is sinh(e·atanh(e·sin φ)) with sin φ written as τ/√(1 + τ²); FT is zero exactly when
        ' τ maps onto TAU1, and DFT is its derivative with respect to τ.
        Dim FT0 As Double = TAU_0 * Sqrt(1 + SIG0 ^ 2) - SIG0 * Sqrt(1 + TAU_0 ^ 2) - TAU1
        Dim DFT0 As Double = (Sqrt((1 + SIG0 ^ 2) * (1 + TAU_0 ^ 2)) - SIG0 * TAU_0) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_0 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_0 ^ 2)
        ' The seven blocks differ only in their index; changing the count means adding or removing
        ' a block and using the last TAU for LATX.
        Dim TAU_1 As Double = TAU_0 - FT0 / DFT0

        Dim SIG1 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_1 / Sqrt(1 + TAU_1 ^ 2)))
        Dim FT1 As Double = TAU_1 * Sqrt(1 + SIG1 ^ 2) - SIG1 * Sqrt(1 + TAU_1 ^ 2) - TAU1
        Dim DFT1 As Double = (Sqrt((1 + SIG1 ^ 2) * (1 + TAU_1 ^ 2)) - SIG1 * TAU_1) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_1 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_1 ^ 2)
        Dim TAU_2 As Double = TAU_1 - FT1 / DFT1

        Dim SIG2 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_2 / Sqrt(1 + TAU_2 ^ 2)))
        Dim FT2 As Double = TAU_2 * Sqrt(1 + SIG2 ^ 2) - SIG2 * Sqrt(1 + TAU_2 ^ 2) - TAU1
        Dim DFT2 As Double = (Sqrt((1 + SIG2 ^ 2) * (1 + TAU_2 ^ 2)) - SIG2 * TAU_2) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_2 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_2 ^ 2)
        Dim TAU_3 As Double = TAU_2 - FT2 / DFT2

        Dim SIG3 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_3 / Sqrt(1 + TAU_3 ^ 2)))
        Dim FT3 As Double = TAU_3 * Sqrt(1 + SIG3 ^ 2) - SIG3 * Sqrt(1 + TAU_3 ^ 2) - TAU1
        Dim DFT3 As Double = (Sqrt((1 + SIG3 ^ 2) * (1 + TAU_3 ^ 2)) - SIG3 * TAU_3) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_3 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_3 ^ 2)
        Dim TAU_4 As Double = TAU_3 - FT3 / DFT3

        Dim SIG4 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_4 / Sqrt(1 + TAU_4 ^ 2)))
        Dim FT4 As Double = TAU_4 * Sqrt(1 + SIG4 ^ 2) - SIG4 * Sqrt(1 + TAU_4 ^ 2) - TAU1
        Dim DFT4 As Double = (Sqrt((1 + SIG4 ^ 2) * (1 + TAU_4 ^ 2)) - SIG4 * TAU_4) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_4 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_4 ^ 2)
        Dim TAU_5 As Double = TAU_4 - FT4 / DFT4

        Dim SIG5 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_5 / Sqrt(1 + TAU_5 ^ 2)))
        Dim FT5 As Double = TAU_5 * Sqrt(1 + SIG5 ^ 2) - SIG5 * Sqrt(1 + TAU_5 ^ 2) - TAU1
        Dim DFT5 As Double = (Sqrt((1 + SIG5 ^ 2) * (1 + TAU_5 ^ 2)) - SIG5 * TAU_5) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_5 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_5 ^ 2)
        Dim TAU_6 As Double = TAU_5 - FT5 / DFT5

        Dim SIG6 As Double = Sinh(ECC_1 * ATanH(ECC_1 * TAU_6 / Sqrt(1 + TAU_6 ^ 2)))
        Dim FT6 As Double = TAU_6 * Sqrt(1 + SIG6 ^ 2) - SIG6 * Sqrt(1 + TAU_6 ^ 2) - TAU1
        Dim DFT6 As Double = (Sqrt((1 + SIG6 ^ 2) * (1 + TAU_6 ^ 2)) - SIG6 * TAU_6) * (1 - ECC_1 ^ 2) * Sqrt(1 + TAU_6 ^ 2) / (1 + (1 - ECC_1 ^ 2) * TAU_6 ^ 2)
        Dim TAU_7 As Double = TAU_6 - FT6 / DFT6

        ' LONX is the offset in degrees, added to the signed TMC: TMC = −45 and LONX = −0.5 give
        ' −45.5.
        Dim LONX As Double = LAMBDA1 * 180 / PI

        ' The latitude is kept as a magnitude and re-signed from SINAL_NS, so any value of XNS
        ' other than N yields a negative latitude.
        Dim LATX As Double = Atan(TAU_7) * 180 / PI
        Dim LATABS As Double = Abs(LATX)

        Dim LATF As Double
        If SINAL_NS = 1 Then
            LATF = LATABS
        Else
            LATF = LATABS * (-1)
        End If

        Dim LONF As Double = TMC + LONX

        VVLONDEC = LONF
        VVLATDEC = LATF

    End Sub


    ''' <summary>
    ''' Lisp args: datum selector 0–5, latitude and longitude in decimal degrees, and a
    ''' central-meridian magnitude or 0 to derive the zone. Returns northing, easting, central
    ''' meridian and convergence in packed D.MMSS, all as reals.
    ''' </summary>
    <LispFunction("FCGEOUTM2")>
    Function FCGEOUTM2(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT = CType(rb.GetValue(0), TypedValue).Value
        LATGR = CType(rb.GetValue(1), TypedValue).Value
        LONGR = CType(rb.GetValue(2), TypedValue).Value
        IMEC = CType(rb.GetValue(3), TypedValue).Value

        CONV_GEOUTM2()

        Return New ResultBuffer(New TypedValue(5001, UTMN), New TypedValue(5001, UTME), New TypedValue(5001, MC), New TypedValue(5001, CM))

    End Function

    ''' <summary>
    ''' Projects LATGR and LONGR to UTM with the classical power series in the longitude difference.
    ''' The meridian arc gives the main northing term, even powers of the difference correct it, and
    ''' odd powers give the easting. The longitude is used as a magnitude, so the easting falls
    ''' below 500,000 m whenever |λ| exceeds the central meridian. Results go to UTMN, UTME, MC and
    ''' CM.
    ''' </summary>
    Private Sub CONV_GEOUTM2()

        Dim EMC As Integer

        'SAD69
        Dim SE20 As Double = 6378160.0
        'CORREGO
        Dim SE21 As Double = 6378388.0
        'WGS84
        Dim SE22 As Double = 6378137.0
        'SIRGAS2000
        Dim SE23 As Double = 6378137.0
        'HAYFORD
        Dim SE24 As Double = 6378388.0
        'GRS80
        Dim SE25 As Double = 6378137.0

        'SAD69
        Dim SRF0 As Double = 298.25000004
        'CORREGO
        Dim SRF01 As Double = 297.00074502
        'WGS84
        Dim SRF02 As Double = 298.257223563
        'SIRGAS2000
        Dim SRF03 As Double = 298.257222101
        'HAYFORD
        Dim SRF04 As Double = 297
        'GRS80
        Dim SRF05 As Double = 298.257222101

        ' IDAT indexes the list directly, so a selector outside 0–5 throws
        ' ArgumentOutOfRangeException; nothing here catches it, so it propagates out of the
        ' calling Lisp function.
        Dim SEMIEIXOS As New List(Of Double)(New Double() {SE20, SE21, SE22, SE23, SE24, SE25})
        Dim SA As Double = SEMIEIXOS(IDAT)

        Dim INV_ACHATAMENTOS As New List(Of Double)(New Double() {SRF0, SRF01, SRF02, SRF03, SRF04, SRF05})
        Dim SB As Double
        Dim SRF0SEL As Double = INV_ACHATAMENTOS(IDAT)
        ' The semi-minor axis comes from a and the inverse flattening: 6378137 × (1 −
        ' 1/298.257222101) ≈ 6356752.314 for GRS80.
        SB = SA * (1 - 1 / SRF0SEL)

        ' SE1 is the first eccentricity and SE2 the second, √(a² − b²)/b.
        Dim SE1 As Double = Sqrt(SA ^ 2 - SB ^ 2) / SA
        Dim SE2 As Double = Sqrt(SA ^ 2 - SB ^ 2) / SB

        ' AO to FO are the meridian-arc coefficients in powers of e up to e^10; VARRE1 combines
        ' them into the arc length from the equator to |φ|.
        Dim AO As Double = 1 + (3 / 4) * SE1 ^ 2 + (45 / 64) * SE1 ^ 4 + (175 / 256) * SE1 ^ 6 + (11025 / 16384) * SE1 ^ 8 + (43659 / 65536) * SE1 ^ 10
        Dim BO As Double = (3 / 4) * SE1 ^ 2 + (15 / 16) * SE1 ^ 4 + (525 / 512) * SE1 ^ 6 + (2205 / 2048) * SE1 ^ 8 + (72765 / 65536) * SE1 ^ 10
        Dim CO As Double = (15 / 64) * SE1 ^ 4 + (105 / 256) * SE1 ^ 6 + (2205 / 4096) * SE1 ^ 8 + (10395 / 16384) * SE1 ^ 10
        Dim DO1 As Double = (35 / 512) * SE1 ^ 6 + (315 / 2048) * SE1 ^ 8 + (31185 / 131072) * SE1 ^ 10
        Dim EO As Double = (315 / 16384) * SE1 ^ 8 + (3465 / 65536) * SE1 ^ 10
        Dim FO As Double = (639 / 131072) * SE1 ^ 10

        Dim LATR, VARRE1, VARRE11, LONABS, XLMB, VARRE3, SIN1 As Double
        Dim VARRE4, VARRE5, VARRE6, VARRE7, VARRE8, VARRE9, VARR10, VARRE10 As Double
        Dim VARRE19, VARRE20, VARR21, VARR22, GMSR22 As Double

        ' Latitude enters as a magnitude; its sign only chooses the false northing below.
        LATR = RADIANOS(Abs(LATGR))

        VARRE1 = SA * (1 - SE1 ^ 2) * (AO * LATR - BO / 2 * Sin(2 * LATR) + CO / 4 * Sin(4 * LATR) - DO1 / 6 * Sin(6 * LATR) + EO / 8 * Sin(8 * LATR) - FO / 10 * Sin(10 * LATR))

        ' The arc is scaled by the UTM factor 0.9996 to give the northing's main term.
        VARRE11 = 0.9996 * VARRE1

        LONABS = Abs(LONGR)

        ' IMEC = 0 derives the zone as Truncate(|λ|/6)·6 + 3: λ = −45.5 gives 7·6 + 3 = 45. A
        ' longitude on a multiple of 6 goes to the zone above, so 48 gives 51.
        If IMEC = 0 Then
            EMC = CInt(Truncate(Abs(LONABS) / 6) * 6 + 3)
        Else
            EMC = IMEC
        End If

        ' XLMB is the longitude difference in units of 10,000 arcseconds: 45.5 − 45 = 0.5° =
        ' 1800″, giving 0.18. Each later term multiplies XLMB^k by 10^(4k) to return to
        ' arcseconds, hence the 10000, 1E+12, 1E+16, 1E+20 and 1E+24 factors.
        XLMB = (LONABS - EMC) * 3600 * 0.0001

        ' VARRE3 is the prime-vertical radius ν = a/√(1 − e² sin²φ).
        VARRE3 = SA / Sqrt(1 - SE1 ^ 2 * Sin(LATR) ^ 2)

        ' GMSDEG(0.0001) reads 0°00′01″ and returns 1/3600°, so SIN1 is the sine of one arcsecond,
        ' the factor that turns arcseconds into radians in each term.
        SIN1 = Sin(RADIANOS(GMSDEG(0.0001)))

        ' 99960000 is 0.9996 × 10^8: the scale factor combined with the 10^8 that XLMB² needs.
        VARRE4 = VARRE3 * Sin(LATR) * Cos(LATR) * SIN1 ^ 2 / 2 * 99960000.0 * XLMB ^ 2

        VARRE5 = SIN1 ^ 4 * VARRE3 * Sin(LATR) * Cos(LATR) ^ 3 / 24 * (5 - Tan(LATR) ^ 2 + 9 * SE2 ^ 2 * Cos(LATR) ^ 2 + 4 * SE2 ^ 4 * Cos(LATR) ^ 4) * 0.9996 * 1.0E+16 * XLMB ^ 4

        VARRE6 = SIN1 ^ 6 * VARRE3 * Sin(LATR) * Cos(LATR) ^ 5 / 720 * (61 - 58 * Tan(LATR) ^ 2 + Tan(LATR) ^ 4 + 270 * SE2 ^ 2 * Cos(LATR) ^ 2 - 330 * SE2 ^ 2 * Sin(LATR) ^ 2) * 0.9996 * 1.0E+24 * XLMB ^ 6

        ' South of the equator the northing is counted down from 10,000,000 m.
        If LATGR < 0 Then
            VARRE7 = 10000000.0 - (VARRE11 + VARRE4 + VARRE5 + VARRE6)
        Else
            VARRE7 = VARRE11 + VARRE4 + VARRE5 + VARRE6
        End If

        ' With XLMB = 0.18 these easting terms are positive and are subtracted from 500,000 m, so
        ' the point lands west of the central meridian.
        VARRE8 = VARRE3 * Cos(LATR) * SIN1 * 0.9996 * 10000 * XLMB

        VARRE9 = SIN1 ^ 3 * VARRE3 * Cos(LATR) ^ 3 / 6 * (1 - Tan(LATR) ^ 2 + SE2 ^ 2 * Cos(LATR) ^ 2) * 0.9996 * 1.0E+12 * XLMB ^ 3

        VARR10 = SIN1 ^ 5 * VARRE3 * Cos(LATR) ^ 5 / 120 * (5 - 18 * Tan(LATR) ^ 2 + Tan(LATR) ^ 4 + 14 * SE2 ^ 2 * Cos(LATR) ^ 2 - 58 * SE2 ^ 2 * Sin(LATR) ^ 2) * 0.9996 * 1.0E+20 * XLMB ^ 5

        VARRE10 = 500000 - (VARRE8 + VARRE9 + VARR10)

        ' VARRE19 to VARR21 form the convergence series in arcseconds, led by sin φ·Δλ; dividing
        ' by 3600 gives degrees.
        VARRE19 = Sin(LATR) * 10000 * XLMB

        VARRE20 = SIN1 ^ 2 * Sin(LATR) * Cos(LATR) ^ 2 / 3 * (1 + 3 * SE2 ^ 2 * Cos(LATR) ^ 2 + 2 * SE2 ^ 4 * Cos(LATR) ^ 4) * 1.0E+12 * XLMB ^ 3

        VARR21 = SIN1 ^ 4 * Sin(LATR) * Cos(LATR) ^ 4 / 15 * (2 - Tan(LATR) ^ 2) * 1.0E+20 * XLMB ^ 5

        '************************************CM

        VARR22 = (VARRE19 + VARRE20 + VARR21) / 3600

        ' DEGGMS packs the magnitude and the sign is put back afterwards: −0.2° becomes −0.12
        ' (0°12′).
        GMSR22 = Sign(VARR22) * DEGGMS(Sign(VARR22) * VARR22)

        UTME = VARRE10
        UTMN = VARRE7
        MC = EMC
        CM = GMSR22

    End Sub


    ''' <summary>
    ''' Lisp args: datum selector 0–5, easting, northing and central meridian. Returns latitude,
    ''' longitude and convergence as reals from CONV_UTMGEO.
    ''' </summary>
    <LispFunction("FCUTMGEO")>
    Function FCUTMGEO(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT = CType(rb.GetValue(0), TypedValue).Value
        UTME = CType(rb.GetValue(1), TypedValue).Value
        UTMN = CType(rb.GetValue(2), TypedValue).Value
        MC = CType(rb.GetValue(3), TypedValue).Value

        CONV_UTMGEO()

        Return New ResultBuffer(New TypedValue(5001, LATGR), New TypedValue(5001, LONGR), New TypedValue(5001, CM))

    End Function


    ''' <summary>
    ''' Inverts UTM with the classical series. The footpoint latitude comes from fixed-point
    ''' iteration on the meridian arc, then corrections in powers of Q give latitude, longitude
    ''' offset and convergence. The northing is always taken back from 10,000,000 m and the latitude
    ''' negated, so this path returns southern latitudes. The longitude is MC ± the offset, then
    ''' negated, so MC is read as a western meridian magnitude.
    ''' </summary>
    Private Sub CONV_UTMGEO()

        Dim UTMEX As Double = UTME
        Dim UTMNX As Double = UTMN
        Dim TMC As Double = MC
        Dim DEGLAT, DEGLON, DEGCM As Double

        'SAD69
        Dim SE20 As Double = 6378160.0
        'CORREGO
        Dim SE21 As Double = 6378388.0
        'WGS84
        Dim SE22 As Double = 6378137.0
        'SIRGAS2000
        Dim SE23 As Double = 6378137.0
        'HAYFORD
        Dim SE24 As Double = 6378388.0
        'GRS80
        Dim SE25 As Double = 6378137.0

        'SAD69
        Dim SRF0 As Double = 298.25000004
        'CORREGO
        Dim SRF01 As Double = 297.00074502
        'WGS84
        Dim SRF02 As Double = 298.257223563
        'SIRGAS2000
        Dim SRF03 As Double = 298.257222101
        'HAYFORD
        Dim SRF04 As Double = 297
        'GRS80
        Dim SRF05 As Double = 298.257222101

        Dim SEMIEIXOS As New List(Of Double)(New Double() {SE20, SE21, SE22, SE23, SE24, SE25})
        Dim SA As Double = SEMIEIXOS(IDAT)

        Dim INV_ACHATAMENTOS As New List(Of Double)(New Double() {SRF0, SRF01, SRF02, SRF03, SRF04, SRF05})
        Dim SB As Double
        Dim SRF0SEL As Double = INV_ACHATAMENTOS(IDAT)
        SB = SA * (1 - 1 / SRF0SEL)

        Dim SE1 As Double = Sqrt(SA ^ 2 - SB ^ 2) / SA
        Dim SE2 As Double = Sqrt(SA ^ 2 - SB ^ 2) / SB

        Dim AO As Double = 1 + (3 / 4) * SE1 ^ 2 + (45 / 64) * SE1 ^ 4 + (175 / 256) * SE1 ^ 6 + (11025 / 16384) * SE1 ^ 8 + (43659 / 65536) * SE1 ^ 10
        Dim BO As Double = (3 / 4) * SE1 ^ 2 + (15 / 16) * SE1 ^ 4 + (525 / 512) * SE1 ^ 6 + (2205 / 2048) * SE1 ^ 8 + (72765 / 65536) * SE1 ^ 10
        Dim CO As Double = (15 / 64) * SE1 ^ 4 + (105 / 256) * SE1 ^ 6 + (2205 / 4096) * SE1 ^ 8 + (10395 / 16384) * SE1 ^ 10
        Dim DO1 As Double = (35 / 512) * SE1 ^ 6 + (315 / 2048) * SE1 ^ 8 + (31185 / 131072) * SE1 ^ 10
        Dim EO As Double = (315 / 16384) * SE1 ^ 8 + (3465 / 65536) * SE1 ^ 10
        Dim FO As Double = (639 / 131072) * SE1 ^ 10

        ' T7FE1 is the arc length per degree (the linear term times π/180), so dividing an arc by
        ' it gives degrees; T7FE2 to T7FE6 are the periodic arc terms in metres.
        Dim T7FE1 As Double = AO * SA * (1 - SE1 ^ 2) * PI / 180
        Dim T7FE2 As Double = BO * SA * (1 - SE1 ^ 2) / 2
        Dim T7FE3 As Double = CO * SA * (1 - SE1 ^ 2) / 4
        Dim T7FE4 As Double = DO1 * SA * (1 - SE1 ^ 2) / 6
        Dim T7FE5 As Double = EO * SA * (1 - SE1 ^ 2) / 8
        Dim T7FE6 As Double = FO * SA * (1 - SE1 ^ 2) / 10

        Dim Q As Double
        ' Q is the easting's distance from 500,000 m in units of 10^6 m: easting 448,000 gives
        ' 0.052.
        Q = 0.000001 * Abs(500000 - UTMEX)

        Dim T7N2 As Double = 10000000.0 - UTMNX

        ' The first guess ignores the periodic terms. Seven more passes put the previous latitude,
        ' in degrees, back into the sine terms; there is no tolerance test, so the count is fixed.
        Dim T7lat1 As Double = T7N2 / 0.9996 * 1 / T7FE1
        Dim T7lat2 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat1)) - T7FE3 * Sin(4 * RADIANOS(T7lat1)) + T7FE4 * Sin(6 * RADIANOS(T7lat1)) - T7FE5 * Sin(8 * RADIANOS(T7lat1)) + T7FE6 * Sin(10 * RADIANOS(T7lat1))) / T7FE1
        Dim T7lat3 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat2)) - T7FE3 * Sin(4 * RADIANOS(T7lat2)) + T7FE4 * Sin(6 * RADIANOS(T7lat2)) - T7FE5 * Sin(8 * RADIANOS(T7lat2)) + T7FE6 * Sin(10 * RADIANOS(T7lat2))) / T7FE1
        Dim T7lat4 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat3)) - T7FE3 * Sin(4 * RADIANOS(T7lat3)) + T7FE4 * Sin(6 * RADIANOS(T7lat3)) - T7FE5 * Sin(8 * RADIANOS(T7lat3)) + T7FE6 * Sin(10 * RADIANOS(T7lat3))) / T7FE1
        Dim T7lat5 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat4)) - T7FE3 * Sin(4 * RADIANOS(T7lat4)) + T7FE4 * Sin(6 * RADIANOS(T7lat4)) - T7FE5 * Sin(8 * RADIANOS(T7lat4)) + T7FE6 * Sin(10 * RADIANOS(T7lat4))) / T7FE1
        Dim T7lat6 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat5)) - T7FE3 * Sin(4 * RADIANOS(T7lat5)) + T7FE4 * Sin(6 * RADIANOS(T7lat5)) - T7FE5 * Sin(8 * RADIANOS(T7lat5)) + T7FE6 * Sin(10 * RADIANOS(T7lat5))) / T7FE1
        Dim T7lat7 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat6)) - T7FE3 * Sin(4 * RADIANOS(T7lat6)) + T7FE4 * Sin(6 * RADIANOS(T7lat6)) - T7FE5 * Sin(8 * RADIANOS(T7lat6)) + T7FE6 * Sin(10 * RADIANOS(T7lat6))) / T7FE1
        Dim T7lat8 As Double = (T7N2 / 0.9996 + T7FE2 * Sin(2 * RADIANOS(T7lat7)) - T7FE3 * Sin(4 * RADIANOS(T7lat7)) + T7FE4 * Sin(6 * RADIANOS(T7lat7)) - T7FE5 * Sin(8 * RADIANOS(T7lat7)) + T7FE6 * Sin(10 * RADIANOS(T7lat7))) / T7FE1

        ' NU is ν at the footpoint latitude, used by every correction below.
        Dim NU As Double = SA / Sqrt(1 - SE1 ^ 2 * Sin(RADIANOS(T7lat8)) ^ 2)

        Dim SIN1, LATR, TVII, TVIII, TD6, TIX, TX, TE5, DLON, TXV, TXVI, TF5, CONVM As Double

        ' SIN1 is the sine of one arcsecond, as in CONV_GEOUTM2.
        SIN1 = Sin(RADIANOS(0.0002777777777777778))
        LATR = T7lat8 * PI / 180

        ' TVII, TVIII and TD6 are the latitude corrections in arcseconds for Q², Q⁴ and Q⁶.
        ' Literals such as 1.0008004… equal powers of 1/0.9996, folded in with the powers of 10^6
        ' that Q needs.
        TVII = Tan(LATR) / (2 * NU ^ 2 * SIN1) * (1 + SE2 ^ 2 * Cos(LATR) ^ 2) * 1.000800480256128 * 1.0E+12 * Q ^ 2
        TVIII = Tan(LATR) / (24 * NU ^ 4 * SIN1) * (5 + 3 * Tan(LATR) ^ 2 + 6 * SE2 ^ 2 * Cos(LATR) ^ 2 - 6 * SE2 ^ 2 * Sin(LATR) ^ 2 - 3 * SE2 ^ 4 * Cos(LATR) ^ 4 - 9 * SE2 ^ 4 * Cos(LATR) ^ 2 * Sin(LATR) ^ 2) * 1.0016016012808964 * 1.0E+24 * Q ^ 4
        TD6 = Tan(LATR) / (720 * NU ^ 6 * SIN1) * (61 + 90 * Tan(LATR) ^ 2 + 45 * Tan(LATR) ^ 4 + 107 * SE2 ^ 2 * Cos(LATR) ^ 2 - 162 * SE2 ^ 2 * Sin(LATR) ^ 2 - 45 * SE2 ^ 2 * Tan(LATR) ^ 2 * Sin(LATR) ^ 2) * 1.0024033635872278 * 1.0E+36 * Q ^ 6

        TIX = 1 / Cos(LATR) / (NU * SIN1) * 1.0004001600640255E+6 * Q
        TX = 1 / (Cos(LATR) * 6 * NU ^ 3 * SIN1) * (1 + 2 * Tan(LATR) ^ 2 + SE2 ^ 2 * Cos(LATR) ^ 2) * 1.001200960640384E+18 * Q ^ 3
        TE5 = 1 / (Cos(LATR) * 120 * NU ^ 5 * SIN1) * (5 + 28 * Tan(LATR) ^ 2 + 24 * Tan(LATR) ^ 4 + 6 * SE2 ^ 2 * Cos(LATR) ^ 2 + 8 * SE2 ^ 2 * Sin(LATR) ^ 2) * 1.0020024022417931E+30 * Q ^ 5

        ' DLON is the longitude offset from the central meridian in arcseconds.
        DLON = TIX - TX + TE5

        ' TXV, TXVI and TF5 form the convergence series in arcseconds.
        TXV = Tan(LATR) / NU / SIN1 * 1000000.0 / 0.9996 * Q
        TXVI = Tan(LATR) / (3 * NU ^ 3 * SIN1) * (1 + Tan(LATR) ^ 2 - SE2 ^ 2 * Cos(LATR) ^ 2 - 2 * SE2 ^ 4 * Cos(LATR) ^ 4) * 1.0E+18 / 0.9988004799360002 * Q ^ 3
        TF5 = Tan(LATR) / 15 / NU ^ 5 / SIN1 * (2 + 5 * Tan(LATR) ^ 5 + 3 * Tan(LATR) ^ 4) * 1.0E+30 / 0.9980015993601282 * Q ^ 5

        ' The convergence is negated for eastings above 500,000 m.
        If UTMEX > 500000 Then
            CONVM = (TXV - TXVI + TF5) / 3600 * (-1)
        Else
            CONVM = (TXV - TXVI + TF5) / 3600
        End If

        ' The latitude passes through DEGGMS, which rounds to nine decimals of a degree and seven
        ' of a minute, and then back through GMSDEG, so the returned value carries that rounding.
        DEGLAT = DEGGMS(T7lat8 - TVII / 3600 + TVIII / 3600 - TD6 / 3600) * (-1)

        LATGR = Val(GMSDEG(DEGLAT))

        If UTMEX > 500000 Then
            DEGLON = DEGGMS(TMC - DLON / 3600) * (-1)
        Else
            DEGLON = DEGGMS(TMC + DLON / 3600) * (-1)
        End If

        LONGR = Val(GMSDEG(DEGLON))

        ' CM is packed D.MMSS with the sign kept outside DEGGMS.
        DEGCM = Sign(CONVM) * DEGGMS(Sign(CONVM) * CONVM)

        CM = DEGCM

    End Sub


    ''' <summary>
    ''' Same arguments and results as FCGEOUTM2 without the central-meridian argument: CONV_GEOUTM
    ''' always derives the zone from the longitude.
    ''' </summary>
    <LispFunction("FCGEOUTM")>
    Function FCGEOUTM(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT = CType(rb.GetValue(0), TypedValue).Value
        LATGR = CType(rb.GetValue(1), TypedValue).Value
        LONGR = CType(rb.GetValue(2), TypedValue).Value

        CONV_GEOUTM()

        Return New ResultBuffer(New TypedValue(5001, UTMN), New TypedValue(5001, UTME), New TypedValue(5001, MC), New TypedValue(5001, CM))

    End Function

    ''' <summary>
    ''' Repeats CONV_GEOUTM2 step for step except that EMC is always Truncate(|λ|/6)·6 + 3 and IMEC
    ''' is ignored; any change to the series has to be made in both routines.
    ''' </summary>
    Private Sub CONV_GEOUTM()

        Dim EMC As Integer

        'SAD69
        Dim SE20 As Double = 6378160.0
        'CORREGO
        Dim SE21 As Double = 6378388.0
        'WGS84
        Dim SE22 As Double = 6378137.0
        'SIRGAS2000
        Dim SE23 As Double = 6378137.0
        'HAYFORD
        Dim SE24 As Double = 6378388.0
        'GRS80
        Dim SE25 As Double = 6378137.0

        'SAD69
        Dim SRF0 As Double = 298.25000004
        'CORREGO
        Dim SRF01 As Double = 297.00074502
        'WGS84
        Dim SRF02 As Double = 298.257223563
        'SIRGAS2000
        Dim SRF03 As Double = 298.257222101
        'HAYFORD
        Dim SRF04 As Double = 297
        'GRS80
        Dim SRF05 As Double = 298.257222101

        Dim SEMIEIXOS As New List(Of Double)(New Double() {SE20, SE21, SE22, SE23, SE24, SE25})
        Dim SA As Double = SEMIEIXOS(IDAT)

        Dim INV_ACHATAMENTOS As New List(Of Double)(New Double() {SRF0, SRF01, SRF02, SRF03, SRF04, SRF05})
        Dim SB As Double
        Dim SRF0SEL As Double = INV_ACHATAMENTOS(IDAT)
        SB = SA * (1 - 1 / SRF0SEL)

        Dim SE1 As Double = Sqrt(SA ^ 2 - SB ^ 2) / SA
        Dim SE2 As Double = Sqrt(SA ^ 2 - SB ^ 2) / SB

        Dim AO As Double = 1 + (3 / 4) * SE1 ^ 2 + (45 / 64) * SE1 ^ 4 + (175 / 256) * SE1 ^ 6 + (11025 / 16384) * SE1 ^ 8 + (43659 / 65536) * SE1 ^ 10
        Dim BO As Double = (3 / 4) * SE1 ^ 2 + (15 / 16) * SE1 ^ 4 + (525 / 512) * SE1 ^ 6 + (2205 / 2048) * SE1 ^ 8 + (72765 / 65536) * SE1 ^ 10
        Dim CO As Double = (15 / 64) * SE1 ^ 4 + (105 / 256) * SE1 ^ 6 + (2205 / 4096) * SE1 ^ 8 + (10395 / 16384) * SE1 ^ 10
        Dim DO1 As Double = (35 / 512) * SE1 ^ 6 + (315 / 2048) * SE1 ^ 8 + (31185 / 131072) * SE1 ^ 10
        Dim EO As Double = (315 / 16384) * SE1 ^ 8 + (3465 / 65536) * SE1 ^ 10
        Dim FO As Double = (639 / 131072) * SE1 ^ 10

        Dim LATR, VARRE1, VARRE11, XLMB, VARRE3, SIN1 As Double
        Dim VARRE4, VARRE5, VARRE6, VARRE7, VARRE8, VARRE9, VARR10, VARRE10 As Double
        Dim VARRE20, VARR21, VARR22, GMSR22 As Double

        LATR = RADIANOS(Abs(LATGR))

        VARRE1 = SA * (1 - SE1 ^ 2) * (AO * LATR - BO / 2 * Sin(2 * LATR) + CO / 4 * Sin(4 * LATR) - DO1 / 6 * Sin(6 * LATR) + EO / 8 * Sin(8 * LATR) - FO / 10 * Sin(10 * LATR))

        VARRE11 = 0.9996 * VARRE1

        Dim LONABS As Double = Abs(LONGR)

        EMC = CInt(Truncate(Abs(LONABS) / 6) * 6 + 3)
        XLMB = (LONABS - EMC) * 3600 * 0.0001

        VARRE3 = SA / Sqrt(1 - SE1 ^ 2 * Sin(LATR) ^ 2)

        SIN1 = Sin(RADIANOS(GMSDEG(0.0001)))

        VARRE4 = VARRE3 * Sin(LATR) * Cos(LATR) * SIN1 ^ 2 / 2 * 99960000.0 * XLMB ^ 2

        VARRE5 = SIN1 ^ 4 * VARRE3 * Sin(LATR) * Cos(LATR) ^ 3 / 24 * (5 - Tan(LATR) ^ 2 + 9 * SE2 ^ 2 * Cos(LATR) ^ 2 + 4 * SE2 ^ 4 * Cos(LATR) ^ 4) * 0.9996 * 1.0E+16 * XLMB ^ 4

        VARRE6 = SIN1 ^ 6 * VARRE3 * Sin(LATR) * Cos(LATR) ^ 5 / 720 * (61 - 58 * Tan(LATR) ^ 2 + Tan(LATR) ^ 4 + 270 * SE2 ^ 2 * Cos(LATR) ^ 2 - 330 * SE2 ^ 2 * Sin(LATR) ^ 2) * 0.9996 * 1.0E+24 * XLMB ^ 6

        If LATGR < 0 Then
            VARRE7 = 10000000.0 - (VARRE11 + VARRE4 + VARRE5 + VARRE6)
        Else
            VARRE7 = VARRE11 + VARRE4 + VARRE5 + VARRE6
        End If

        VARRE8 = VARRE3 * Cos(LATR) * SIN1 * 0.9996 * 10000 * XLMB

        VARRE9 = SIN1 ^ 3 * VARRE3 * Cos(LATR) ^ 3 / 6 * (1 - Tan(LATR) ^ 2 + SE2 ^ 2 * Cos(LATR) ^ 2) * 0.9996 * 1.0E+12 * XLMB ^ 3

        VARR10 = SIN1 ^ 5 * VARRE3 * Cos(LATR) ^ 5 / 120 * (5 - 18 * Tan(LATR) ^ 2 + Tan(LATR) ^ 4 + 14 * SE2 ^ 2 * Cos(LATR) ^ 2 - 58 * SE2 ^ 2 * Sin(LATR) ^ 2) * 0.9996 * 1.0E+20 * XLMB ^ 5

        VARRE10 = 500000 - (VARRE8 + VARRE9 + VARR10)

        Dim VARRE19 As Double = Sin(LATR) * 10000 * XLMB

        VARRE20 = SIN1 ^ 2 * Sin(LATR) * Cos(LATR) ^ 2 / 3 * (1 + 3 * SE2 ^ 2 * Cos(LATR) ^ 2 + 2 * SE2 ^ 4 * Cos(LATR) ^ 4) * 1.0E+12 * XLMB ^ 3

        VARR21 = SIN1 ^ 4 * Sin(LATR) * Cos(LATR) ^ 4 / 15 * (2 - Tan(LATR) ^ 2) * 1.0E+20 * XLMB ^ 5

        '************************************CM

        VARR22 = (VARRE19 + VARRE20 + VARR21) / 3600

        GMSR22 = Sign(VARR22) * DEGGMS(Sign(VARR22) * VARR22)

        UTME = VARRE10
        UTMN = VARRE7
        MC = EMC
        CM = GMSR22

    End Sub

    ''' <summary>
    ''' Lisp args: source and target datum selectors 0–3, latitude and longitude in decimal degrees,
    ''' and height. Returns the shifted latitude, longitude and height from CONV_DATUM.
    ''' </summary>
    <LispFunction("FCDATUM")>
    Function FCDATUM(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT1 = CType(rb.GetValue(0), TypedValue).Value
        IDAT2 = CType(rb.GetValue(1), TypedValue).Value
        LAT1GR = CType(rb.GetValue(2), TypedValue).Value
        LON1GR = CType(rb.GetValue(3), TypedValue).Value
        ALT1 = CType(rb.GetValue(4), TypedValue).Value

        CONV_DATUM()

        Return New ResultBuffer(New TypedValue(5001, LAT2GR), New TypedValue(5001, LON2GR), New TypedValue(5001, ALT2))

    End Function

    ''' <summary>
    ''' Shifts a position between two of four datums with the Molodensky differential formulas. It
    ''' uses a translation picked from a table of datum pairs and the differences in semi-major axis
    ''' and flattening. It reads LAT1GR, LON1GR and ALT1 and writes LAT2GR, LON2GR and ALT2.
    ''' </summary>
    Private Sub CONV_DATUM()

        Dim XLAT1, XLON1, XALT1 As Double
        Dim XLAT2, XLON2, XALT2 As Double

        Dim SENA1 As Integer = IDAT1
        Dim SENB1 As Integer = IDAT2

        XLAT1 = LAT1GR
        XLON1 = LON1GR
        XALT1 = ALT1

        ' Selector values 0–3 used to recognise each datum pair below.
        Dim cc As Integer = 0
        Dim c1 As Integer = 1
        Dim c2 As Integer = 2
        Dim c3 As Integer = 3

        'SAD69
        Dim aSEM001 As Double = 6378160.0
        'Corrego
        Dim aSEM002 As Double = 6378388.0
        'WGS84
        Dim aSEM003 As Double = 6378137.0
        'SIRGAS2000
        Dim aSEM004 As Double = 6378137.0

        Dim aa0, ff0 As Double

        'SAD69
        Dim fSEM001 As Double = 298.25000004
        'Corrego
        Dim fSEM002 As Double = 297.00074502
        'WGS84
        Dim fSEM003 As Double = 298.257223563
        'SIRGAS2000
        Dim fSEM004 As Double = 298.257222101

        Dim astar, fstar As Double

        'Translations X
        Dim DX1 As Double = 138.7
        Dim DX2 As Double = -66.87
        ' The third pair goes through selector 0, undoing the first translation and applying the
        ' second: −138.7 + (−66.87) = −205.57 for X, and likewise for Y and Z.
        Dim DX3 As Double = -DX1 + DX2
        Dim DX4 As Double = -67.348
        Dim DX5 As Double = -206.048
        ' The sixth pair, selectors 2 and 3, carries no translation.
        Dim DX6 As Double = 0

        'Translations Y
        Dim DY1 As Double = -164.4
        Dim DY2 As Double = 4.37
        Dim DY3 As Double = -DY1 + DY2
        Dim DY4 As Double = 3.879
        Dim DY5 As Double = 168.279
        Dim DY6 As Double = 0

        'Translations Z
        Dim DZ1 As Double = -34.4
        Dim DZ2 As Double = -38.52
        Dim DZ3 As Double = -DZ1 + DZ2
        Dim DZ4 As Double = -38.223
        Dim DZ5 As Double = -3.823
        Dim DZ6 As Double = 0

        Dim SENA, SENTIDO As Integer
        Dim MO1, MO2, MO3, MO4, MO5, MO6 As Integer

        ' Each MO records whether the call matches a table pair forward (+1), backward (−1) or not
        ' at all (0). The six pairs cover every pair of distinct selectors 0–3, so at most one MO
        ' is non-zero; the sixth gives +1 in both directions.
        If (SENA1 = cc And SENB1 = c1) Then
            MO1 = 1
        ElseIf (SENA1 = c1 And SENB1 = cc) Then
            MO1 = -1
        Else
            MO1 = 0
        End If

        Dim MOMAX As Integer = MO1
        Dim MOMIN As Integer = MO1

        If (SENA1 = cc And SENB1 = c2) Then
            MO2 = 1
        ElseIf (SENA1 = c2 And SENB1 = cc) Then
            MO2 = -1
        Else
            MO2 = 0
        End If
        If MO2 > MOMAX Then MOMAX = MO2
        If MO2 < MOMIN Then MOMIN = MO2

        If (SENA1 = c1 And SENB1 = c2) Then
            MO3 = 1
        ElseIf (SENA1 = c2 And SENB1 = c1) Then
            MO3 = -1
        Else
            MO3 = 0
        End If
        If MO3 > MOMAX Then MOMAX = MO3
        If MO3 < MOMIN Then MOMIN = MO3

        If (SENA1 = cc And SENB1 = c3) Then
            MO4 = 1
        ElseIf (SENA1 = c3 And SENB1 = cc) Then
            MO4 = -1
        Else
            MO4 = 0
        End If
        If MO4 > MOMAX Then MOMAX = MO4
        If MO4 < MOMIN Then MOMIN = MO4

        If (SENA1 = c1 And SENB1 = c3) Then
            MO5 = 1
        ElseIf (SENA1 = c3 And SENB1 = c1) Then
            MO5 = -1
        Else
            MO5 = 0
        End If
        If MO5 > MOMAX Then MOMAX = MO5
        If MO5 < MOMIN Then MOMIN = MO5

        If (SENA1 = c3 And SENB1 = c2) Then
            MO6 = 1
        ElseIf (SENA1 = c2 And SENB1 = c3) Then
            MO6 = 1
        Else
            MO6 = 0
        End If
        If MO6 > MOMAX Then MOMAX = MO6
        If MO6 < MOMIN Then MOMIN = MO6

        Dim SENTIDOS As New List(Of Integer)(New Integer() {MO1, MO2, MO3, MO4, MO5, MO6})

        ' SENTIDO is the non-zero direction if there is one. Source 2 and target 0 set only MO2 =
        ' −1, so SENTIDO = −1, SENA = IndexOf(−1) + 1 = 2, and tx = −66.87 × −1 = 66.87.
        If MOMAX <> 0 Then
            SENTIDO = MOMAX
        Else
            SENTIDO = MOMIN
        End If

        ' When source and target are equal, or a selector is outside 0–3, every MO is 0;
        ' IndexOf(0) finds the first entry and the translation is multiplied by 0.
        SENA = SENTIDOS.IndexOf(SENTIDO) + 1

        Dim TRANSL_X As New List(Of Double)(New Double() {DX1, DX2, DX3, DX4, DX5, DX6})
        Dim despx As Double = TRANSL_X(SENA - 1) * SENTIDO

        Dim TRANSL_Y As New List(Of Double)(New Double() {DY1, DY2, DY3, DY4, DY5, DY6})
        Dim despy As Double = TRANSL_Y(SENA - 1) * SENTIDO

        Dim TRANSL_Z As New List(Of Double)(New Double() {DZ1, DZ2, DZ3, DZ4, DZ5, DZ6})
        Dim despz As Double = TRANSL_Z(SENA - 1) * SENTIDO

        ' aa0 and ff0 describe the source ellipsoid and astar and fstar the target; a selector
        ' outside 0–3 leaves them at 0, and 1/ff0 or 1/fstar then becomes infinite.
        If IDAT1 = 0 Then
            aa0 = aSEM001
            ff0 = fSEM001
        End If
        If IDAT2 = 0 Then
            astar = aSEM001
            fstar = fSEM001
        End If

        If IDAT1 = 1 Then
            aa0 = aSEM002
            ff0 = fSEM002
        End If
        If IDAT2 = 1 Then
            astar = aSEM002
            fstar = fSEM002
        End If

        If IDAT1 = 2 Then
            aa0 = aSEM003
            ff0 = fSEM003
        End If
        If IDAT2 = 2 Then
            astar = aSEM003
            fstar = fSEM003
        End If

        If IDAT1 = 3 Then
            aa0 = aSEM004
            ff0 = fSEM004
        End If
        If IDAT2 = 3 Then
            astar = aSEM004
            fstar = fSEM004
        End If

        ' bb0 is the source semi-minor axis, and ecc1 and ecc2 the source's first and second
        ' eccentricities.
        Dim FLT1, bb0, ecc1, ecc2 As Double
        FLT1 = 1 / ff0
        bb0 = aa0 * (1 - FLT1)
        ecc1 = Sqrt(aa0 ^ 2 - bb0 ^ 2) / aa0
        ecc2 = Sqrt(aa0 ^ 2 - bb0 ^ 2) / bb0

        Dim tx, ty, tz As Double
        tx = despx
        ty = despy
        tz = despz

        Dim pphi, plam As Double
        pphi = RADIANOS(XLAT1)
        plam = RADIANOS(XLON1)

        'Molodensky
        Dim RN, RM As Double
        ' RN is the prime-vertical radius ν, and RM the meridian radius ρ written as ν/(1 + e′²
        ' cos²φ).
        RN = aa0 / (1 - ecc1 ^ 2 * Sin(pphi) ^ 2) ^ 0.5
        RM = RN / (1 + ecc2 ^ 2 * Cos(pphi) ^ 2)

        Dim FLT2 As Double = 1 / fstar

        Dim DA, DF As Double
        ' DA and DF are target minus source, so moving to a smaller ellipsoid gives a negative DA.
        DA = astar - aa0
        DF = FLT2 - FLT1

        Dim DLATG, LATN, DLONG, LONN, DALT As Double

        ' The latitude shift is worked in degrees, rounded to 14 decimals and turned back to
        ' radians before adding. The longitude shift uses only the translations, since the
        ' ellipsoid differences do not enter it.
        DLATG = Round(1 / RM * ((aa0 * DF + FLT1 * DA) * Sin(2 * pphi) - tx * Sin(pphi) * Cos(plam) - ty * Sin(pphi) * Sin(plam) + tz * Cos(pphi)) * 180 / PI, 14)
        LATN = pphi + RADIANOS(DLATG)

        DLONG = 1 / (RN * Cos(pphi)) * (-tx * Sin(plam) + ty * Cos(plam)) * 180 / PI
        LONN = plam + RADIANOS(DLONG)

        ' DALT is in metres and is added to the input height.
        DALT = tx * Cos(pphi) * Cos(plam) + ty * Cos(pphi) * Sin(plam) + tz * Sin(pphi) - DA * (aa0 / RN) + DF * (bb0 / aa0) * RN * Sin(pphi) ^ 2

        ' GRAUS turns the radians back into decimal degrees.
        XLAT2 = GRAUS(LATN)
        XLON2 = GRAUS(LONN)
        XALT2 = XALT1 + DALT

        LAT2GR = XLAT2
        LON2GR = XLON2
        ALT2 = XALT2

    End Sub


    ''' <summary>
    ''' Same arguments and results as FCDATUM, but selectors run 0–5 and CONV_DATUM2 works through
    ''' Earth-centred coordinates.
    ''' </summary>
    <LispFunction("FCDATUM2")>
    Function FCDATUM2(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT1 = CType(rb.GetValue(0), TypedValue).Value
        IDAT2 = CType(rb.GetValue(1), TypedValue).Value
        LAT1GR = CType(rb.GetValue(2), TypedValue).Value
        LON1GR = CType(rb.GetValue(3), TypedValue).Value
        ALT1 = CType(rb.GetValue(4), TypedValue).Value

        CONV_DATUM2()

        Return New ResultBuffer(New TypedValue(5001, LAT2GR), New TypedValue(5001, LON2GR), New TypedValue(5001, ALT2))

    End Function


    ''' <summary>
    ''' Converts the source position to Earth-centred X, Y, Z on the source ellipsoid, applies the
    ''' difference of the two datums' translations, and iterates on latitude to return to geographic
    ''' coordinates on the target ellipsoid. Each datum carries its own translation, so two datums
    ''' with equal translations differ only through their ellipsoids.
    ''' </summary>
    Private Sub CONV_DATUM2()

        Dim aA1, bB1, dX1, dY1, dZ1 As Double
        Dim aA2, bB2, dX2, dY2, dZ2 As Double

        ' bB values are flattenings, not semi-minor axes: 1/0.00335289187 ≈ 298.25. Selectors
        ' outside 0–5 leave all five values at 0.
        Select Case IDAT1
            Case 0        ' SAD69
                aA1 = 6378160.0
                bB1 = 0.00335289187
                dX1 = -67.35
                dY1 = 3.88
                dZ1 = -38.22
            Case 1        ' CORREGO
                aA1 = 6378388.0
                bB1 = 0.00336700337
                dX1 = -206.05
                dY1 = 168.28
                dZ1 = -3.82
            Case 2        'WGS84
                aA1 = 6378137.0
                bB1 = 0.00335281066
                dX1 = 0.0
                dY1 = 0.0
                dZ1 = 0.0
            Case 3        ' SIRGAS2000
                aA1 = 6378137.0
                bB1 = 0.00335281068
                dX1 = 0.0
                dY1 = 0.0
                dZ1 = 0.0
            Case 4        ' Hayford/Ourem
                aA1 = 6378388.0
                bB1 = 0.00336700337
                dX1 = -223.2
                dY1 = 110.2
                dZ1 = 36.6
            Case 5        ' GRS80
                aA1 = 6378137.0
                bB1 = 0.00335281068
                dX1 = 0.0
                dY1 = 0.0
                dZ1 = 0.0
        End Select


        Select Case IDAT2
            Case 0        ' SAD69
                aA2 = 6378160.0
                bB2 = 0.00335289187
                dX2 = -67.35
                dY2 = 3.88
                dZ2 = -38.22
            Case 1        ' CORREGO
                aA2 = 6378388.0
                bB2 = 0.00336700337
                dX2 = -206.05
                dY2 = 168.28
                dZ2 = -3.82
            Case 2        'WGS84
                aA2 = 6378137.0
                bB2 = 0.00335281066
                dX2 = 0.0
                dY2 = 0.0
                dZ2 = 0.0
            Case 3        ' SIRGAS2000
                aA2 = 6378137.0
                bB2 = 0.00335281068
                dX2 = 0.0
                dY2 = 0.0
                dZ2 = 0.0
            Case 4        ' Hayford/Ourem
                aA2 = 6378388.0
                bB2 = 0.00336700337
                dX2 = -223.2
                dY2 = 110.2
                dZ2 = 36.6
            Case 5        ' GRS80
                aA2 = 6378137.0
                bB2 = 0.00335281068
                dX2 = 0.0
                dY2 = 0.0
                dZ2 = 0.0
        End Select

        Dim f, l, h1 As Double

        f = LAT1GR * PI / 180.0
        l = LON1GR * PI / 180.0
        h1 = ALT1

        Dim e1, b1, c1, c, v, X11, Y11, Z11, X, Y, Z, HDIF As Double

        ' e1 is the squared eccentricity 2f − f², about 0.0066945 for the first selector; c1 is ν
        ' at the input latitude.
        e1 = 2 * bB1 - (1 * bB1) ^ 2
        c1 = aA1 / Sqrt(1 - e1 * Sin(f) ^ 2)

        X11 = (c1 + h1) * Cos(f) * Cos(l)
        Y11 = (c1 + h1) * Cos(f) * Sin(l)
        ' Z uses ν(1 − e²) because the polar axis is the shorter one.
        Z11 = (c1 * (1 - e1) + h1) * Sin(f)

        ' Adding dX1 − dX2 applies the source datum's translation and removes the target's. Going
        ' from selector 2 to selector 0 gives X + 0 − (−67.35) = X + 67.35.
        X = X11 + (dX1 - dX2)
        Y = Y11 + (dY1 - dY2)
        Z = Z11 + (dZ1 - dZ2)

        b1 = 2 * bB2 - (1 * bB2) ^ 2
        ' The iteration starts from the source latitude.
        v = f

        ' Each pass recomputes ν at the current latitude and updates the latitude from Z and the
        ' distance from the axis. The loop ends once ν changes by at most 1e-11 m between the old
        ' and new latitude, and has no pass limit.
        Do

            c = aA2 / Sqrt(1 - b1 * Sin(v) ^ 2)
            v = Math.Atan((Z + c * b1 * Sin(v)) / Sqrt(X * X + Y * Y))
            HDIF = (aA2 / Sqrt(1 - b1 * Sin(v) ^ 2)) - c

        Loop While Math.Abs(HDIF) > 1.0E-11

        ' Atan of Y/X lies within ±90°; for X = 0 the quotient is infinite and the result is
        ' exactly ±90°.
        l = Math.Atan(Y / X)

        LAT2GR = v * 180 / PI
        LON2GR = l * 180 / PI
        ' Height is the distance from the axis divided by cos φ, minus ν from the last pass.
        ALT2 = Sqrt(X * X + Y * Y) / Cos(v) - c

    End Sub

    ''' <summary>
    ''' Performs the same Molodensky shift as CONV_DATUM, reading and writing the same fields. Only
    ''' the translation table differs: the sixth pair carries 0.478, 0.491 and −0.297, and the fifth
    ''' pair's Y is 160.521.
    ''' </summary>
    Private Sub CONV_DATUMX()

        Dim XLAT1, XLON1, XALT1 As Double
        Dim XLAT2, XLON2, XALT2 As Double

        Dim SENA1 As Integer = IDAT1
        Dim SENB1 As Integer = IDAT2

        XLAT1 = LAT1GR
        XLON1 = LON1GR
        XALT1 = ALT1

        Dim cc As Integer = 0
        Dim c1 As Integer = 1
        Dim c2 As Integer = 2
        Dim c3 As Integer = 3

        'SAD69
        Dim aSEM001 As Double = 6378160.0
        'Corrego
        Dim aSEM002 As Double = 6378388.0
        'WGS84
        Dim aSEM003 As Double = 6378137.0
        'SIRGAS2000
        Dim aSEM004 As Double = 6378137.0

        Dim aa0, ff0 As Double

        'SAD69
        Dim fSEM001 As Double = 298.25000004
        'Corrego
        Dim fSEM002 As Double = 297.00074502
        'WGS84
        Dim fSEM003 As Double = 298.257223563
        'SIRGAS2000
        Dim fSEM004 As Double = 298.257222101

        Dim astar, fstar As Double

        'Translations X
        Dim DX1 As Double = 138.7
        Dim DX2 As Double = -66.87
        Dim DX3 As Double = -DX1 + DX2
        Dim DX4 As Double = -67.348
        Dim DX5 As Double = -206.048
        Dim DX6 As Double = 0.478

        'Translations Y
        Dim DY1 As Double = -164.4
        Dim DY2 As Double = 4.37
        Dim DY3 As Double = -DY1 + DY2
        Dim DY4 As Double = 3.879
        Dim DY5 As Double = 160.52100000000002
        Dim DY6 As Double = 0.491

        'Translations Z
        Dim DZ1 As Double = -34.4
        Dim DZ2 As Double = -38.52
        Dim DZ3 As Double = -DZ1 + DZ2
        Dim DZ4 As Double = -38.223
        Dim DZ5 As Double = -3.8230000000000004
        Dim DZ6 As Double = -0.297

        Dim SENA, SENTIDO As Integer
        Dim MO1, MO2, MO3, MO4, MO5, MO6 As Integer

        If (SENA1 = cc And SENB1 = c1) Then
            MO1 = 1
        ElseIf (SENA1 = c1 And SENB1 = cc) Then
            MO1 = -1
        Else
            MO1 = 0
        End If

        Dim MOMAX As Integer = MO1
        Dim MOMIN As Integer = MO1

        If (SENA1 = cc And SENB1 = c2) Then
            MO2 = 1
        ElseIf (SENA1 = c2 And SENB1 = cc) Then
            MO2 = -1
        Else
            MO2 = 0
        End If
        If MO2 > MOMAX Then MOMAX = MO2
        If MO2 < MOMIN Then MOMIN = MO2

        If (SENA1 = c1 And SENB1 = c2) Then
            MO3 = 1
        ElseIf (SENA1 = c2 And SENB1 = c1) Then
            MO3 = -1
        Else
            MO3 = 0
        End If
        If MO3 > MOMAX Then MOMAX = MO3
        If MO3 < MOMIN Then MOMIN = MO3

        If (SENA1 = cc And SENB1 = c3) Then
            MO4 = 1
        ElseIf (SENA1 = c3 And SENB1 = cc) Then
            MO4 = -1
        Else
            MO4 = 0
        End If
        If MO4 > MOMAX Then MOMAX = MO4
        If MO4 < MOMIN Then MOMIN = MO4

        If (SENA1 = c1 And SENB1 = c3) Then
            MO5 = 1
        ElseIf (SENA1 = c3 And SENB1 = c1) Then
            MO5 = -1
        Else
            MO5 = 0
        End If
        If MO5 > MOMAX Then MOMAX = MO5
        If MO5 < MOMIN Then MOMIN = MO5

        If (SENA1 = c3 And SENB1 = c2) Then
            MO6 = 1
        ElseIf (SENA1 = c2 And SENB1 = c3) Then
            MO6 = 1
        Else
            MO6 = 0
        End If
        If MO6 > MOMAX Then MOMAX = MO6
        If MO6 < MOMIN Then MOMIN = MO6

        Dim SENTIDOS As New List(Of Integer)(New Integer() {MO1, MO2, MO3, MO4, MO5, MO6})

        If MOMAX <> 0 Then
            SENTIDO = MOMAX
        Else
            SENTIDO = MOMIN
        End If

        SENA = SENTIDOS.IndexOf(SENTIDO) + 1

        Dim TRANSL_X As New List(Of Double)(New Double() {DX1, DX2, DX3, DX4, DX5, DX6})
        Dim despx As Double = TRANSL_X(SENA - 1) * SENTIDO

        Dim TRANSL_Y As New List(Of Double)(New Double() {DY1, DY2, DY3, DY4, DY5, DY6})
        Dim despy As Double = TRANSL_Y(SENA - 1) * SENTIDO

        Dim TRANSL_Z As New List(Of Double)(New Double() {DZ1, DZ2, DZ3, DZ4, DZ5, DZ6})
        Dim despz As Double = TRANSL_Z(SENA - 1) * SENTIDO

        If IDAT1 = 0 Then
            aa0 = aSEM001
            ff0 = fSEM001
        End If
        If IDAT2 = 0 Then
            astar = aSEM001
            fstar = fSEM001
        End If

        If IDAT1 = 1 Then
            aa0 = aSEM002
            ff0 = fSEM002
        End If
        If IDAT2 = 1 Then
            astar = aSEM002
            fstar = fSEM002
        End If

        If IDAT1 = 2 Then
            aa0 = aSEM003
            ff0 = fSEM003
        End If
        If IDAT2 = 2 Then
            astar = aSEM003
            fstar = fSEM003
        End If

        If IDAT1 = 3 Then
            aa0 = aSEM004
            ff0 = fSEM004
        End If
        If IDAT2 = 3 Then
            astar = aSEM004
            fstar = fSEM004
        End If

        Dim FLT1, bb0, ecc1, ecc2 As Double
        FLT1 = 1 / ff0
        bb0 = aa0 * (1 - FLT1)
        ecc1 = Sqrt(aa0 ^ 2 - bb0 ^ 2) / aa0
        ecc2 = Sqrt(aa0 ^ 2 - bb0 ^ 2) / bb0

        Dim tx, ty, tz As Double
        tx = despx
        ty = despy
        tz = despz

        Dim pphi, plam As Double
        pphi = RADIANOS(XLAT1)
        plam = RADIANOS(XLON1)

        'Molodensky
        Dim RN, RM As Double
        RN = aa0 / (1 - ecc1 ^ 2 * Sin(pphi) ^ 2) ^ 0.5
        RM = RN / (1 + ecc2 ^ 2 * Cos(pphi) ^ 2)

        Dim FLT2 As Double = 1 / fstar

        Dim DA, DF As Double
        DA = astar - aa0
        DF = FLT2 - FLT1

        Dim DLATG, LATN, DLONG, LONN, DALT As Double

        DLATG = Round(1 / RM * ((aa0 * DF + FLT1 * DA) * Sin(2 * pphi) - tx * Sin(pphi) * Cos(plam) - ty * Sin(pphi) * Sin(plam) + tz * Cos(pphi)) * 180 / PI, 14)
        LATN = pphi + RADIANOS(DLATG)

        DLONG = 1 / (RN * Cos(pphi)) * (-tx * Sin(plam) + ty * Cos(plam)) * 180 / PI
        LONN = plam + RADIANOS(DLONG)

        DALT = tx * Cos(pphi) * Cos(plam) + ty * Cos(pphi) * Sin(plam) + tz * Sin(pphi) - DA * (aa0 / RN) + DF * (bb0 / aa0) * RN * Sin(pphi) ^ 2

        XLAT2 = GRAUS(LATN)
        XLON2 = GRAUS(LONN)
        XALT2 = XALT1 + DALT

        LAT2GR = XLAT2
        LON2GR = XLON2
        ALT2 = XALT2

    End Sub


    ''' <summary>
    ''' Computes an approximate convergence and point scale factor from decimal latitude and
    ''' longitude and writes them to VVCM and VVFE. The inputs are rebuilt as packed D.MMSS numbers
    ''' and signed by the N/S and E/W letters, not by their own sign, then unpacked to decimal
    ''' degrees. The central meridian comes from the longitude, the scale factor from k0/√(1 − (cos
    ''' φ sin Δλ)²) and the convergence from Δλ·sin φ.
    ''' </summary>
    Private Sub CALCULA_CONVERGENCIA_FATORDEESCALA(ByVal XXLATDEC As Double, ByVal XXLONDEC As Double, ByVal XXNS As String, ByVal XXEW As String)

        Dim XDEC As Double
        Dim SDEG, SMIN, SSEC As String
        Dim D001U, M001U, S001U, S001Z As String
        Dim D0001U, M001W, S001W, S001X As String
        Dim XLATV, XLONV As Double
        Dim N As Double

        XDEC = XXLATDEC
        ' Degrees, minutes and seconds are split as magnitudes, with seconds formatted to five
        ' decimals and a point: −23.5 gives "23", "30" and "00.00000".
        SDEG = CStr(Math.Abs(Fix(XDEC)))
        SMIN = CStr(Math.Abs(Fix((XDEC - Fix(XDEC)) * 60)))
        SSEC = Math.Abs(((XDEC - Fix(XDEC)) * 60 - Fix((XDEC - Fix(XDEC)) * 60)) * 60).ToString("00.00000", Globalization.CultureInfo.InvariantCulture)

        D001U = SDEG
        M001U = SMIN.PadLeft(2, "0"c)
        ' Whole seconds are padded to two digits and the fraction is scaled by 100,000 and padded
        ' to five, so 5.25″ gives "05" and "25000".
        S001U = Fix(Val(SSEC)).ToString.PadLeft(2, "0"c)
        S001Z = Val(SSEC).ToString(Globalization.CultureInfo.InvariantCulture)
        S001Z = Fix((Val(S001Z) - Fix(Val(S001U))) * 100000).ToString.PadLeft(5, "0"c)

        XDEC = XXLONDEC
        SDEG = CStr(Math.Abs(Fix(XDEC)))
        SMIN = CStr(Math.Abs(Fix((XDEC - Fix(XDEC)) * 60)))
        SSEC = Math.Abs(((XDEC - Fix(XDEC)) * 60 - Fix((XDEC - Fix(XDEC)) * 60)) * 60).ToString("00.00000", Globalization.CultureInfo.InvariantCulture)

        D0001U = SDEG
        M001W = SMIN.PadLeft(2, "0"c)
        S001W = Fix(Val(SSEC)).ToString.PadLeft(2, "0"c)
        S001X = Val(SSEC).ToString(Globalization.CultureInfo.InvariantCulture)
        S001X = Fix((Val(S001X) - Fix(Val(S001W))) * 100000).ToString.PadLeft(5, "0"c)

        ' Concatenation gives D.MMSSsssss: 23°30′05.25″ becomes Val("23.300525000") = 23.300525,
        ' with a point read as decimal separator in every culture.
        XLATV = Val(D001U & "." & M001U & S001U & S001Z)
        XLONV = Val(D0001U & "." & M001W & S001W & S001X)

        ' The sign comes from the letters alone; with a letter other than those tested the value
        ' stays positive.
        If (XXEW = "W") Then
            XLONV = XLONV * (-1)
        End If

        If (XXEW = "E") Then
            XLONV = XLONV * (1)
        End If

        If (XXNS = "N") Then
            XLATV = XLATV * (1)
        End If

        If (XXNS = "S") Then
            XLATV = XLATV * (-1)
        End If

        Dim DN1 As Double
        Dim n1 As Double
        ' This unpacks D.MMSS back to degrees: 23.30 gives 23 + 30/60 + 0/3600 = 23.5, and DN1
        ' then restores the sign.
        DN1 = Sign(XLATV)
        n1 = XLATV * DN1

        Dim GDEGX As Double
        GDEGX = Int(n1)

        Dim RESZ1 As Double
        RESZ1 = (n1 - GDEGX) * 100
        Dim CMIN001 As Double
        CMIN001 = Int(RESZ1)
        Dim CSE001 As Double
        CSE001 = (RESZ1 - CMIN001) * 100

        Dim DN2 As Double
        Dim n2 As Double
        DN2 = Sign(XLONV)
        n2 = XLONV * DN2

        Dim GDEGY As Double
        GDEGY = Int(n2)

        Dim RESZ2 As Double
        RESZ2 = (n2 - GDEGY) * 100
        Dim CMIN002 As Double
        CMIN002 = Int(RESZ2)
        Dim CSE002 As Double
        CSE002 = (RESZ2 - CMIN002) * 100

        Dim L_RAD01_X As Double
        Dim L_RAD01_Y As Double

        L_RAD01_X = (GDEGX + CMIN001 / 60 + CSE001 / 3600) * DN1
        L_RAD01_Y = (GDEGY + CMIN002 / 60 + CSE002 / 3600) * DN2

        ' Int rounds down, so λ = −45.5 gives Int(−7.58) = −8 and LONX001 = −8·6 + 3 = −45.
        Dim LONX001 As Integer = CInt(Int(L_RAD01_Y / 6) * 6 + 3)

        Dim FATOR_ESCALA As Double = 0.9996

        Dim VT11H2 As Double = 1

        Dim VT11H As Double = Cos(RADIANOS(L_RAD01_X))

        ' Worked example: φ = −23.5° and Δλ = −0.5° give cos φ·sin Δλ ≈ 0.9171 × −0.0087 ≈
        ' −0.0080, so N ≈ 0.9996/√(1 − 0.000064) ≈ 0.99963.
        N = FATOR_ESCALA / Sqrt(VT11H2 - (VT11H * Sin(RADIANOS(L_RAD01_Y - LONX001))) ^ 2)

        'Meridian convergence
        Dim SF_UTM_GRID As Double = (L_RAD01_Y - LONX001) * Sin(RADIANOS(L_RAD01_X))

        ' For the same point, (−0.5)·sin(−23.5°) ≈ 0.199°; this value is decimal degrees, unlike
        ' the packed CM of the CONV_GEOUTM routines.
        VVCM = SF_UTM_GRID

        VVFE = N

    End Sub


    ''' <summary>
    ''' Fetches the URL passed from Lisp and returns the last line of the response body. It returns
    ''' an empty string when the response declares no positive length or when any step throws.
    ''' </summary>
    <LispFunction("FCDECLINA")>
    Public Function FCDECLINA(ByVal rbfArgs As ResultBuffer) As String

        Dim rb As Array = rbfArgs.AsArray
        Dim cSTRURL As String = CType(rb.GetValue(0), TypedValue).Value

        Dim cARQRES As String = ""

        Try

            Dim wClient As New Net.WebClient
            ' SecurityProtocol is process-wide, so from here on every ServicePointManager-based
            ' connection in the host is limited to TLS 1.2.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            ' The body fetched here is not kept; a failure here still sends control to the Catch
            ' and yields an empty string.
            wClient.DownloadString(cSTRURL)

            Dim req As Net.HttpWebRequest
            req = CType(Net.WebRequest.Create(New Uri(cSTRURL)), Net.HttpWebRequest)
            Using resp As Net.WebResponse = req.GetResponse
                ' ContentLength is −1 when the server sends no length, as with chunked responses,
                ' and the method then returns an empty string.
                Dim DownloadFileSize As Long = resp.ContentLength

                If DownloadFileSize > 0 Then
                    Dim srp As New IO.StreamReader(resp.GetResponseStream)
                    ' Each ReadLine overwrites cARQRES, so only the final line survives.
                    While srp.EndOfStream = False
                        cARQRES = srp.ReadLine()
                    End While
                    srp.Close()
                End If
            End Using

        Catch
            cARQRES = ""

        End Try

        Return cARQRES

    End Function


    ''' <summary>
    ''' Lisp args: image path and angle in degrees. Draws the image rotated about its bottom-left
    ''' corner on a white bitmap and saves it as myimg.jpg in the same folder. A copy goes on the
    ''' Windows clipboard and the original path is returned.
    ''' </summary>
    <LispFunction("FIMGOLE")>
    Function FIMGOLE(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As TypedValue() = rbfArgs.AsArray
        Dim arquivo As String = CType(rb.GetValue(0), TypedValue).Value
        Dim angulo As Single = CType(rb.GetValue(1), TypedValue).Value
        ' Path.Combine adds the separator that Path.GetDirectoryName leaves off.
        Dim newarquivo As String = Path.Combine(Path.GetDirectoryName(arquivo), "myimg.jpg")
        'Original image
        Dim imgOrig As Image = New Bitmap(arquivo)

        Dim translateX As Integer
        Dim translateY As Integer

        ' A non-zero angle adds 5 pixels to width and height; whatever the rotation moves past
        ' that margin is not drawn, and a zero angle keeps the original size.
        If (angulo = 0) Then
            translateX = 0
            translateY = 0
        Else
            translateX = 5
            translateY = 5
        End If

        Dim bmpNova As Bitmap = New Bitmap(imgOrig.Width + translateX, imgOrig.Height + translateY)
        ' Copying the resolution keeps the printed size equal to the source's.
        bmpNova.SetResolution(imgOrig.HorizontalResolution, imgOrig.VerticalResolution)

        ' The transforms are prepended, so a drawn point is first moved up by the image height,
        ' then rotated about the origin, then moved back: a rotation about (0, Height). Positive
        ' angles turn clockwise on screen because y points down.
        Using g As Graphics = Graphics.FromImage(bmpNova)
            g.Clear(Color.White)
            g.TranslateTransform(0, imgOrig.Height)  'translate to the position
            g.RotateTransform(angulo)
            g.TranslateTransform(0, -imgOrig.Height)  'restore the old translate

            g.DrawImage(imgOrig, New PointF(0, 0))
        End Using
        ' Bitmap(path) keeps its file open until disposed, so releasing it here lets the save
        ' succeed even when the source is myimg.jpg itself.
        imgOrig.Dispose()

        ' Any existing myimg.jpg is overwritten.
        bmpNova.Save(newarquivo, Imaging.ImageFormat.Jpeg)
        bmpNova.Dispose()

        ' The saved file is reloaded and copied into a memory stream, so image2 can be disposed
        ' and the file unlocked; Image.FromFile would otherwise hold myimg.jpg. The stream stays
        ' open, as Image.FromStream requires for the image's lifetime.
        Dim image2 As Image = Image.FromFile(newarquivo)
        Dim ms As New MemoryStream()

        image2.Save(ms, Imaging.ImageFormat.Jpeg)
        image2.Dispose()
        ms.Position = 0
        ' Clipboard access requires a single-threaded-apartment thread; nothing in this method
        ' catches exceptions, so that failure or an unreadable image propagates out of FIMGOLE.
        Clipboard.SetImage(Image.FromStream(ms))

        Return New ResultBuffer(New TypedValue(5005, arquivo))
    End Function


    ''' <summary>
    ''' Downloads the URL in the first argument to the path in the second and returns that path
    ''' whether or not the download succeeded. Errors are swallowed, so callers have to check the
    ''' file themselves.
    ''' </summary>
    <LispFunction("FIMGIMP")>
    Function FIMGIMP(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As TypedValue() = rbfArgs.AsArray
        Dim arquivo1 As String = CType(rb.GetValue(0), TypedValue).Value
        Dim arquivo2 As String = CType(rb.GetValue(1), TypedValue).Value

        Try
            Dim wClient As New System.Net.WebClient
            wClient.DownloadFile(arquivo1, arquivo2)

        Catch
        End Try

        Return New ResultBuffer(New TypedValue(5005, arquivo2))

    End Function

    ''' <summary>
    ''' Lisp args: datum selector 0–5, latitude and longitude in decimal degrees, central-meridian
    ''' magnitude, and hemisphere and E/W letters. Returns the northing and easting that CONV_GEORTM
    ''' writes to RTMN and RTME.
    ''' </summary>
    <LispFunction("FCGEORTM")>
    Function FCGEORTM(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT = CType(rb.GetValue(0), TypedValue).Value
        LATGR = CType(rb.GetValue(1), TypedValue).Value
        LONGR = CType(rb.GetValue(2), TypedValue).Value
        IMEC = CType(rb.GetValue(3), TypedValue).Value
        NS = CType(rb.GetValue(4), TypedValue).Value
        EW = CType(rb.GetValue(5), TypedValue).Value

        CONV_GEORTM(IDAT, LATGR, LONGR, IMEC, NS, EW)

        Return New ResultBuffer(New TypedValue(5001, RTMN), New TypedValue(5001, RTME))

    End Function

    ''' <summary>
    ''' Projects to a transverse Mercator with scale factor 0.999995, false easting 400,000 m and,
    ''' in the south, false northing 5,000,000 m, using the same arc and longitude-difference series
    ''' as CONV_GEOUTM2. The longitude difference is a magnitude whose side is chosen by comparing
    ''' signed longitudes, with the central meridian made negative for W.
    ''' </summary>
    Private Sub CONV_GEORTM(ByVal XIDATUM As Integer, ByVal XLATGR As Double, ByVal XLONGR As Double, ByVal XMC As Integer, ByVal XNS As String, ByVal XEW As String)

        Dim ESEMEQ, ESEMPO As Double

        ' Latitude and longitude come from the LATGR and LONGR fields rather than the parameters,
        ' which FCGEORTM sets to the same values; the hemisphere follows the latitude's sign, not
        ' the letter.
        Dim LAT0Y As Double = LATGR
        Dim LON0Y As Double = LONGR
        Dim MM0Y As Integer

        MM0Y = XMC
        If (XEW = "W") Then
            MM0Y = MM0Y * (-1)
        End If

        If (XEW = "E") Then
            MM0Y = MM0Y * (1)
        End If

        'SAD69
        If XIDATUM = 0 Then
            ESEMEQ = 6378160.0
            ESEMPO = 6356774.719
        End If

        'Corrego
        If XIDATUM = 1 Then
            ESEMEQ = 6378388.0
            ESEMPO = 6356912.0
        End If

        'WGS84
        If XIDATUM = 2 Then
            ESEMEQ = 6378137.0
            ESEMPO = 6356752.31424518
        End If

        'SIRGAS2000
        If XIDATUM = 3 Then
            ESEMEQ = 6378137.0
            ESEMPO = 6356752.3141
        End If

        'Hayford
        If XIDATUM = 4 Then
            ESEMEQ = 6378388.0
            ESEMPO = 6356911.9
        End If

        'GRS80
        If XIDATUM = 5 Then
            ESEMEQ = 6378137.0
            ESEMPO = 6356752.3141
        End If

        ' MO and N1 to N5 are the meridian-arc coefficients in the eccentricity √(a² − b²)/a, like
        ' AO to FO in CONV_GEOUTM2.
        Dim MO As Double = 1 + (3 / 4) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 2 + (45 / 64) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 4 + (175 / 256) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 6 + (11025 / 16384) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 8 + (43659 / 65536) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 10

        Dim N1 As Double = (3 / 4) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 2 + (15 / 16) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 4 + (525 / 512) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 6 + (2205 / 2048) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 8 + (72765 / 65536) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 10

        Dim N2 As Double = (15 / 64) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 4 + (105 / 256) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 6 + (2205 / 4096) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 8 + (10395 / 16384) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 10

        Dim N3 As Double = (35 / 512) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 6 + (315 / 2048) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 8 + (31185 / 131072) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 10

        Dim N4 As Double = (315 / 16384) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 8 + (3465 / 65536) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 10

        Dim N5 As Double = (639 / 131072) * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ) ^ 10

        Dim VLAT6 As Double = 1.29852166793243E-32 * (ESEMEQ / Math.Sqrt(1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2 * Sin(RADIANOS(LAT0Y)) ^ 2)) * Sin(RADIANOS(LAT0Y * Sign(LAT0Y))) * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 5 / 720 * (61 - 58 * Tan(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2 + Tan(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 4 + 270 * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 2 * Cos(LAT0Y * Sign(LAT0Y)) ^ 2 - 330 * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 2 * Sin(LAT0Y * Sign(LAT0Y)) ^ 2) * 0.999995 * 1.0E+24

        Dim VLON5 As Double = 2.6783932024479E-27 * (ESEMEQ / Math.Sqrt(1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2 * Sin(RADIANOS(LAT0Y)) ^ 2)) * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 5 / 120 * (5 - 18 * Tan(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2 + Tan(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 4 + 14 * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 2 * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2 - 58 * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 2 * Sin(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2) * 0.999995 * 1.0E+20

        ' VARCO is the meridian arc to |φ|; times 0.999995 it becomes the northing's main term.
        Dim VARCO As Double = ESEMEQ * (1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2) * (MO * (LAT0Y * Sign(LAT0Y) * PI / 180) - N1 * Sin(RADIANOS(2 * LAT0Y) * Sign(LAT0Y)) / 2 + N2 * Sin(RADIANOS(4 * LAT0Y) * Sign(LAT0Y)) / 4 - N3 * Sin(RADIANOS(6 * LAT0Y) * Sign(LAT0Y)) / 6 + N4 * Sin(RADIANOS(8 * LAT0Y) * Sign(LAT0Y)) / 8 - N5 * Sin(RADIANOS(10 * LAT0Y) * Sign(LAT0Y)) / 10)

        Dim VLATK As Double = 0.999995 * VARCO

        Dim VLAT2 As Double = (ESEMEQ / Math.Sqrt(1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2 * Sin(RADIANOS(LAT0Y)) ^ 2)) * Sin(RADIANOS(LAT0Y * Sign(LAT0Y))) * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) * 2.35044305389E-11 / 2 * 99999500.0

        Dim VLAT4 As Double = 5.5245825495862E-22 * (ESEMEQ / Math.Sqrt(1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2 * Sin(RADIANOS(LAT0Y)) ^ 2)) * Sin(RADIANOS(LAT0Y * Sign(LAT0Y))) * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 3 / 24 * (5 - Tan(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2 + 9 * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 2 * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2 + 4 * (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 4 * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 4) * 0.999995 * 1.0E+16

        Dim VLON1 As Double = (ESEMEQ / Math.Sqrt(1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2 * Sin(RADIANOS(LAT0Y)) ^ 2)) * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) * 4.84813681107636E-06 * 0.999995 * 10000

        Dim VLON3 As Double = 1.13952694919095E-16 * (ESEMEQ / Math.Sqrt(1 - (ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMEQ ^ 2 * Sin(RADIANOS(LAT0Y)) ^ 2)) * (Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 3 / 6) * (1 - Tan(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2 + (Math.Sqrt(ESEMEQ ^ 2 - ESEMPO ^ 2) / ESEMPO) ^ 2 * Cos(RADIANOS(LAT0Y * Sign(LAT0Y))) ^ 2) * 0.999995 * 1.0E+12

        ' DLMB is |λ − λ0| in units of 10,000″: λ = −45.5 with a central meridian of 45 W gives
        ' 0.5 × 3600 × 0.0001 = 0.18.
        Dim DLMB As Double = 0.0001 * ((LON0Y - MM0Y) * 3600) * Sign(0.0001 * ((LON0Y - MM0Y) * 3600))

        Dim RTE, RTN As Double

        ' In that example MM0Y = −45 is not below −45.5, so the easting is 400,000 m minus the
        ' series and points west of the meridian lie below 400,000.
        If MM0Y < LON0Y Then
            RTE = 400000 + (VLON1 * DLMB + VLON3 * DLMB ^ 3 + VLON5 * DLMB ^ 5)
        Else
            RTE = 400000 - (VLON1 * DLMB + VLON3 * DLMB ^ 3 + VLON5 * DLMB ^ 5)
        End If

        ' South of the equator the series is subtracted from 5,000,000 m.
        If LAT0Y < 0 Then
            RTN = 5000000.0 - (VLATK + VLAT2 * DLMB ^ 2 + VLAT4 * DLMB ^ 4 + VLAT6 * DLMB ^ 6)
        Else
            RTN = VLATK + VLAT2 * DLMB ^ 2 + VLAT4 * DLMB ^ 4 + VLAT6 * DLMB ^ 6
        End If

        RTMN = RTN
        RTME = RTE

    End Sub


    ''' <summary>
    ''' Inverse of FCGEORTM. Lisp args are datum selector 0–5, easting, northing, central-meridian
    ''' magnitude, and N/S and E/W letters; returns decimal latitude and longitude from CONV_RTMGEO.
    ''' </summary>
    <LispFunction("FCRTMGEO")>
    Function FCRTMGEO(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim rb As Array = rbfArgs.AsArray
        IDAT = CType(rb.GetValue(0), TypedValue).Value
        RTME = CType(rb.GetValue(1), TypedValue).Value
        RTMN = CType(rb.GetValue(2), TypedValue).Value
        MC = CType(rb.GetValue(3), TypedValue).Value
        NS = CType(rb.GetValue(4), TypedValue).Value
        EW = CType(rb.GetValue(5), TypedValue).Value

        CONV_RTMGEO(IDAT, RTME, RTMN, MC, NS, EW)

        Return New ResultBuffer(New TypedValue(5001, VVLATDEC), New TypedValue(5001, VVLONDEC))

    End Function

    ''' <summary>
    ''' Finds the footpoint latitude by fixed-point iteration on the meridian arc, then applies the
    ''' inverse series in QQ to get latitude and longitude offsets. The latitude takes its sign from
    ''' XNS, and the longitude is the signed central meridian plus or minus the offset.
    ''' </summary>
    Private Sub CONV_RTMGEO(ByVal XIDATUM As Integer, ByVal XRTME As Double, ByVal XRTMN As Double, ByVal XMC As Integer, ByVal XNS As String, ByVal XEW As String)

        Dim ESEMIX, ESEMIY As Double

        'SAD69
        If XIDATUM = 0 Then
            ESEMIX = 6378160.0
            ESEMIY = 6356774.719
        End If

        'Corrego
        If XIDATUM = 1 Then
            ESEMIX = 6378388.0
            ESEMIY = 6356912.0
        End If

        'WGS84
        If XIDATUM = 2 Then
            ESEMIX = 6378137.0
            ESEMIY = 6356752.31424518
        End If

        'SIRGAS2000
        If XIDATUM = 3 Then
            ESEMIX = 6378137.0
            ESEMIY = 6356752.3141
        End If

        'Hayford
        If XIDATUM = 4 Then
            ESEMIX = 6378388.0
            ESEMIY = 6356911.9
        End If

        'GRS80
        If XIDATUM = 5 Then
            ESEMIX = 6378137.0
            ESEMIY = 6356752.3141
        End If

        Dim MECY As Integer = XMC

        If (XEW = "W") Then
            MECY = MECY * (-1)
        End If

        If (XEW = "E") Then
            MECY = MECY * (1)
        End If

        Dim FIME As Double = XRTME
        Dim FIMN As Double = XRTMN
        Dim SNS As String = XNS

        Dim FIME2 As Double = (400000 - FIME) * Sign(400000 - FIME)
        ' The northing is always taken back from 5,000,000 m, giving the distance from the equator
        ' for a southern point: N = 2,400,000 gives 2,600,000.
        Dim FIMN2 As Double = 5000000 - FIMN

        Dim H1 As Double = 1 + (3 / 4) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 2 + (45 / 64) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 4 + (175 / 256) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 6 + (11025 / 16384) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 8 + (43659 / 65536) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 10
        Dim H2 As Double = (3 / 4) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 2 + (15 / 16) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 4 + (525 / 512) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 6 + (2205 / 2048) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 8 + (72765 / 65536) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 10

        Dim H0 As Double = H1 * ESEMIX * (1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2) * PI / 180

        ' LAT1 is the first guess in degrees, dividing by the arc length per degree H0; LAT2 to
        ' LAT6 feed the previous value into the periodic terms, five passes with no tolerance
        ' test.
        Dim LAT1 As Double = FIMN2 / 0.999995 * (1 / H0)

        Dim N1 As Double = H2 * ESEMIX * (1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2) / 2

        Dim H3 As Double = (15 / 64) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 4 + (105 / 256) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 6 + (2205 / 4096) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 8 + (10395 / 16384) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 10
        Dim H4 As Double = (35 / 512) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 6 + (315 / 2048) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 8 + (31185 / 131072) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 10
        Dim HI1 As Double = (315 / 16384) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 8 + (3465 / 65536) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 10
        Dim HI2 As Double = (639 / 131072) * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX) ^ 10

        Dim N2 As Double = H3 * ESEMIX * (1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2) / 4
        Dim N3 As Double = H4 * ESEMIX * (1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2) / 6
        Dim N4 As Double = HI1 * ESEMIX * (1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2) / 8
        Dim N5 As Double = HI2 * ESEMIX * (1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2) / 10

        Dim LAT2 As Double = 1 / H0 * (FIMN2 / 0.999995 + N1 * Sin(2 * RADIANOS(LAT1)) - N2 * Sin(4 * RADIANOS(LAT1)) + N3 * Sin(6 * RADIANOS(LAT1)) - N4 * Sin(8 * RADIANOS(LAT1)) + N5 * Sin(10 * RADIANOS(LAT1)))
        Dim LAT3 As Double = 1 / H0 * (FIMN2 / 0.999995 + N1 * Sin(2 * RADIANOS(LAT2)) - N2 * Sin(4 * RADIANOS(LAT2)) + N3 * Sin(6 * RADIANOS(LAT2)) - N4 * Sin(8 * RADIANOS(LAT2)) + N5 * Sin(10 * RADIANOS(LAT2)))
        Dim LAT4 As Double = 1 / H0 * (FIMN2 / 0.999995 + N1 * Sin(2 * RADIANOS(LAT3)) - N2 * Sin(4 * RADIANOS(LAT3)) + N3 * Sin(6 * RADIANOS(LAT3)) - N4 * Sin(8 * RADIANOS(LAT3)) + N5 * Sin(10 * RADIANOS(LAT3)))
        Dim LAT5 As Double = 1 / H0 * (FIMN2 / 0.999995 + N1 * Sin(2 * RADIANOS(LAT4)) - N2 * Sin(4 * RADIANOS(LAT4)) + N3 * Sin(6 * RADIANOS(LAT4)) - N4 * Sin(8 * RADIANOS(LAT4)) + N5 * Sin(10 * RADIANOS(LAT4)))
        Dim LAT6 As Double = 1 / H0 * (FIMN2 / 0.999995 + N1 * Sin(2 * RADIANOS(LAT5)) - N2 * Sin(4 * RADIANOS(LAT5)) + N3 * Sin(6 * RADIANOS(LAT5)) - N4 * Sin(8 * RADIANOS(LAT5)) + N5 * Sin(10 * RADIANOS(LAT5)))

        Dim LAT13 As Double = Math.Tan(RADIANOS(LAT6) * Sign(LAT6))

        Dim LAT15 As Double = 720 * (ESEMIX / Math.Sqrt(1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2 * Sin(RADIANOS(LAT6)) ^ 2)) ^ 6

        Dim LATC6, LONC5, LATC2, LATC4, LONC1, LONC3, QQ, LATRES, LONDIF, LONRES As Double
        Dim LATSIG, LATG, LATM, LATS, LONSIG, LONGD, LONM, LONS As Double

        LATC6 = LAT13 / (LAT15 * Sin(RADIANOS(0.000277777777777777))) * (61 + 90 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 + 45 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 4 + 107 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 2 * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 - 162 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 2 * Sin(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 - 45 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 2 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 * Sin(RADIANOS(LAT6) * Sign(LAT6)) ^ 2) * 1.0000300005250071 * 1.0E+36

        LONC5 = (1 / Cos(RADIANOS(LAT6) * Sign(LAT6))) / (120 * (ESEMIX / Math.Sqrt(1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2 * Sin(RADIANOS(LAT6)) ^ 2)) ^ 5 * Sin(RADIANOS(0.000277777777777777))) * (5 + 28 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 + 24 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 4 + 6 * ((ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 + 8 * ((ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) * Sin(RADIANOS(LAT6) * Sign(LAT6)) ^ 2) * 1.0000250003750044 * 1.0E+30

        LATC2 = Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) / (2 * (ESEMIX / Math.Sqrt(1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2 * Sin(RADIANOS(LAT6)) ^ 2)) ^ 2 * Sin(RADIANOS(0.000277777777777777))) * (1 + (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2 * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 2) * 1.0000100000750005 * 1.0E+12

        LATC4 = Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) / (24 * (ESEMIX / Math.Sqrt(1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2 * Sin(RADIANOS(LAT6)) ^ 2)) ^ 4 * Sin(RADIANOS(0.000277777777777777))) * (5 + 3 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 + 6 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 2 * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 - 6 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 2 * Sin(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 - 3 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 4 * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 4 - 9 * (Math.Sqrt(ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2) ^ 4 * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 4 * Sin(RADIANOS(LAT6) * Sign(LAT6)) ^ 2) * 1.0000200002500026 * 1.0E+24

        LONC1 = (1 / Cos(RADIANOS(LAT6) * Sign(LAT6))) / ((ESEMIX / Math.Sqrt(1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2 * Sin(RADIANOS(LAT6)) ^ 2)) * Sin(RADIANOS(0.000277777777777777))) * 1.0000050000250003 * 1000000.0

        LONC3 = (1 / Cos(RADIANOS(LAT6) * Sign(LAT6))) / (6 * (ESEMIX / Math.Sqrt(1 - (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIX ^ 2 * Sin(RADIANOS(LAT6)) ^ 2)) ^ 3 * Sin(RADIANOS(0.000277777777777777))) * (1 + 2 * Math.Tan(RADIANOS(LAT6) * Sign(LAT6)) ^ 2 + (ESEMIX ^ 2 - ESEMIY ^ 2) / ESEMIY ^ 2 * Cos(RADIANOS(LAT6) * Sign(LAT6)) ^ 2) * 1.0000150001500012 * 1.0E+18

        ' QQ is |E − 400,000|/10^6: easting 352,000 gives 0.048.
        QQ = 0.000001 * FIME2

        ' The corrections are in arcseconds, so the footpoint is converted to arcseconds,
        ' corrected, and divided back into degrees.
        LATRES = (LAT6 * 3600 - LATC2 * QQ ^ 2 + LATC4 * QQ ^ 4 - LATC6 * QQ ^ 6) / 3600

        LONDIF = (LONC1 * QQ - LONC3 * QQ ^ 3 + LONC5 * QQ ^ 5) / 3600

        ' East of the false easting the offset is added to the signed meridian: with 45 W, an
        ' easting above 400,000 gives −45 + offset.
        If FIME > 400000 Then
            LONRES = MECY + LONDIF
        Else
            LONRES = MECY - LONDIF
        End If

        ' With a letter other than N or S, LATSIG keeps its default of 0 and the returned latitude
        ' is 0.
        If XNS = "N" Then
            LATSIG = LATRES
        End If

        If XNS = "S" Then
            LATSIG = LATRES * (-1)
        End If

        LATG = Int(LATSIG * Sign(LATSIG)) * Sign(LATSIG)
        LATM = Int((LATSIG * Sign(LATSIG) - Int(LATSIG * Sign(LATSIG))) * 60)
        LATS = ((LATSIG * Sign(LATSIG) - Int(LATSIG * Sign(LATSIG))) * 60 - Int((LATSIG * Sign(LATSIG) - Int(LATSIG * Sign(LATSIG))) * 60)) * 60

        LONSIG = LONRES
        LONGD = Int(LONSIG * Sign(LONSIG)) * Sign(LONSIG)
        LONM = Int((LONSIG * Sign(LONSIG) - Int(LONSIG * Sign(LONSIG))) * 60)
        LONS = ((LONSIG * Sign(LONSIG) - Int(LONSIG * Sign(LONSIG))) * 60 - Int((LONSIG * Sign(LONSIG) - Int(LONSIG * Sign(LONSIG))) * 60)) * 60

        VVLONDEC = LONSIG
        VVLATDEC = LATSIG

    End Sub


    ''' <summary>
    ''' Lisp args: decimal angle and a type string. Formats the angle as degrees, minutes and
    ''' seconds with three decimals; LAT and LON append a hemisphere letter, any other type gets a
    ''' leading minus for negatives.
    ''' </summary>
    <LispFunction("FCDEGGMS")>
    Function FCDEGGMS(ByVal rbfArgs As ResultBuffer) As String

        Dim rb As TypedValue() = rbfArgs.AsArray
        Dim dadosX1 As Double = CType(rb.GetValue(0), TypedValue).Value
        Dim TIPO As String = CType(rb.GetValue(1), TypedValue).Value

        Dim dadosDegGMS As String
        Dim DG, DM, DS As Double
        Dim sdd, sm, ss As String
        Dim iAngDeg As Double
        Dim sSinal As String
        Dim iChoice As Integer

        iChoice = 3

        iAngDeg = dadosX1

        ' Fix truncates toward zero, so minutes and seconds share the angle's sign and are printed
        ' as magnitudes: −23.5 gives DG = −23, DM = −30 and DS = 0, shown as 23°30'00.000"S.
        DG = Fix(iAngDeg)
        DM = Fix((iAngDeg - DG) * 60)
        DS = ((iAngDeg - DG) * 60 - DM) * 60

        sdd = CStr(Math.Abs(DG))
        sm = CStr(Math.Abs(DM))

        ' Format uses the current culture's decimal separator, so the seconds can appear as
        ' 00,000.
        ss = Format(Math.Abs(DS), "00.000")

        ' With iChoice fixed at 3 the three-decimal pattern is the one applied.
        If iChoice = 0 Then
            ss = Format(Math.Abs(DS), "00")
        End If
        If iChoice = 1 Then
            ss = Format(Math.Abs(DS), "00.0")
        End If
        If iChoice = 2 Then
            ss = Format(Math.Abs(DS), "00.00")
        End If
        If iChoice = 3 Then
            ss = Format(Math.Abs(DS), "00.000")
        End If
        If iChoice = 4 Then
            ss = Format(Math.Abs(DS), "00.0000")
        End If
        If iChoice = 5 Then
            ss = Format(Math.Abs(DS), "00.00000")
        End If
        If iChoice = 6 Then
            ss = Format(Math.Abs(DS), "00.000000")
        End If
        If iChoice = 7 Then
            ss = Format(Math.Abs(DS), "00.0000000")
        End If
        If iChoice = 8 Then
            ss = Format(Math.Abs(DS), "00.00000000")
        End If

        ' Zero counts as S for LAT and W for LON because the tests need a value above 0; Option
        ' Compare Text lets "lat" or "Lon" match as well.
        Select Case TIPO
            Case "LAT"
                sSinal = "S"
                If iAngDeg > 0 Then sSinal = "N"
                dadosDegGMS = sdd & "°" & sm & "'" & ss & """" & sSinal
            Case "LON"
                sSinal = "W"
                If iAngDeg > 0 Then sSinal = "E"
                dadosDegGMS = sdd & "°" & sm & "'" & ss & """" & sSinal
            Case Else
                sSinal = ""
                If iAngDeg < 0 Then sSinal = "-"
                dadosDegGMS = sSinal & sdd & "°" & sm & "'" & ss & """"
        End Select


        Return dadosDegGMS

    End Function

    ''' <summary>
    ''' Same as FCDEGGMS, but the third argument chooses 0 to 8 decimals for the seconds; any other
    ''' value keeps three.
    ''' </summary>
    <LispFunction("FCDEGGMS2")>
    Function FCDEGGMS2(ByVal rbfArgs As ResultBuffer) As String

        Dim rb As TypedValue() = rbfArgs.AsArray
        Dim dadosX1 As Double = CType(rb.GetValue(0), TypedValue).Value
        Dim TIPO As String = CType(rb.GetValue(1), TypedValue).Value
        Dim iCHOICE1 As Integer = CType(rb.GetValue(2), TypedValue).Value


        Dim dadosDegGMS As String
        Dim DG, DM, DS As Double
        Dim sdd, sm, ss As String
        Dim iAngDeg As Double
        Dim sSinal As String

        iAngDeg = dadosX1

        DG = Fix(iAngDeg)
        DM = Fix((iAngDeg - DG) * 60)
        DS = ((iAngDeg - DG) * 60 - DM) * 60

        sdd = CStr(Math.Abs(DG))
        sm = CStr(Math.Abs(DM))

        ss = Format(Math.Abs(DS), "00.000")

        If iCHOICE1 = 0 Then
            ss = Format(Math.Abs(DS), "00")
        End If
        If iCHOICE1 = 1 Then
            ss = Format(Math.Abs(DS), "00.0")
        End If
        If iCHOICE1 = 2 Then
            ss = Format(Math.Abs(DS), "00.00")
        End If
        If iCHOICE1 = 3 Then
            ss = Format(Math.Abs(DS), "00.000")
        End If
        If iCHOICE1 = 4 Then
            ss = Format(Math.Abs(DS), "00.0000")
        End If
        If iCHOICE1 = 5 Then
            ss = Format(Math.Abs(DS), "00.00000")
        End If
        If iCHOICE1 = 6 Then
            ss = Format(Math.Abs(DS), "00.000000")
        End If
        If iCHOICE1 = 7 Then
            ss = Format(Math.Abs(DS), "00.0000000")
        End If
        If iCHOICE1 = 8 Then
            ss = Format(Math.Abs(DS), "00.00000000")
        End If

        Select Case TIPO
            Case "LAT"
                sSinal = "S"
                If iAngDeg > 0 Then sSinal = "N"
                dadosDegGMS = sdd & "°" & sm & "'" & ss & """" & sSinal
            Case "LON"
                sSinal = "W"
                If iAngDeg > 0 Then sSinal = "E"
                dadosDegGMS = sdd & "°" & sm & "'" & ss & """" & sSinal
            Case Else
                sSinal = ""
                If iAngDeg < 0 Then sSinal = "-"
                dadosDegGMS = sSinal & sdd & "°" & sm & "'" & ss & """"
        End Select


        Return dadosDegGMS

    End Function


    ''' <summary>
    ''' Converts packed D.MMSS to decimal degrees: 23.3015 gives dg = 23 and ds = 30.15, so minutes
    ''' 30 and seconds 15, and 23 + 30/60 + 15/3600 ≈ 23.504167. Rounding ds to 14 decimals stops
    ''' binary residue such as 29.99999… from losing a minute. The sign is removed first and
    ''' restored at the end, and 0 returns 0.
    ''' </summary>
    Function GMSDEG(ByVal AngGMS As Double) As Double
        Dim AngDEG As Double
        Dim dg, dm, ds As Double
        Dim lSinal As Integer
        Dim subAnguloY2 As Double

        lSinal = Sign(AngGMS)
        AngGMS = AngGMS * lSinal

        dg = Fix(AngGMS)
        ds = Math.Round(((AngGMS - dg) * 100), 14)
        subAnguloY2 = Fix(ds)
        dm = (ds - subAnguloY2) * 100

        AngDEG = (dg + subAnguloY2 / 60 + dm / 3600) * lSinal

        GMSDEG = AngDEG

    End Function

    ''' <summary>
    ''' Converts decimal degrees to packed D.MMSS, the inverse of GMSDEG: 23.504166667 gives g = 23,
    ''' minutes 30.25 after rounding to seven decimals, M = 30 and s = 15, so 23 + 0.30 + 0.0015 =
    ''' 23.3015. The comparisons with 60 catch minutes or seconds that rounding has pushed up to 60.
    ''' </summary>
    Function DEGGMS(ByVal AngDeg As Double) As Double
        Dim g, M, s As Double
        Dim ss As Double
        Dim lSinal As Integer

        lSinal = Sign(AngDeg)
        AngDeg = AngDeg * lSinal

        ss = Math.Round(AngDeg, 9)

        g = Fix(ss)
        ss = Math.Round(((ss - g) * 60), 7)

        If ss >= 60 Then ss = ss - 60

        M = Fix(ss)

        If M >= 60 Then
            M = M - 60
            g = g + 1
        End If

        s = (ss - M) * 60
        If Math.Round(s, 5) >= 60 Then
            s = 60 - Math.Round(s, 5)
            M = M + 1
            If M + 1 >= 60 Then
                M = M - 60
                g = g + 1
            End If
        End If

        DEGGMS = (g + M / 100 + s / 10000) * lSinal

    End Function

    ''' <summary>
    ''' ANGG is ByRef but only read, so the caller's variable is left unchanged.
    ''' </summary>
    Private Function RADIANOS(ByRef ANGG As Double) As Double
        Dim ANGR As Double

        ANGR = ANGG * (PI / 180)

        RADIANOS = ANGR
    End Function

    ''' <summary>
    ''' Inverse of RADIANOS: π radians gives 180.
    ''' </summary>
    Private Function GRAUS(ByRef ANGR As Double) As Double
        Dim ANGG As Double

        ANGG = ANGR * (180 / PI)

        GRAUS = ANGG

    End Function

    ''' <summary>
    ''' Equals ½·ln((1 + value)/(1 − value)) and is defined for |value| &lt; 1.
    ''' </summary>
    Public Function ATanH(ByVal value As Double) _
    As Double
        Return Math.Log((1 + value) / _
                  (1 - value)) / 2
    End Function

    ''' <summary>
    ''' Inverse hyperbolic sine as ln(x + √(x² + 1)), defined for every real x; 0 gives ln 1 = 0.
    ''' </summary>
    Public Function ASinH(ByVal value As Double) _
        As Double
        Return Math.Log(value + _
                 Math.Sqrt(value * value + 1))
    End Function


End Class
