Imports Xunit

''' <summary>The conversion jobs against PROJ/GDAL figures for the same points.</summary>
Public Class ConversionTests

    ''' <summary>
    ''' xUnit builds a new instance per test, so no ClassFCDATUM state carries between tests.
    ''' </summary>
    Private ReadOnly cad As New ClassFCDATUM()

    ''' <summary>
    ''' Checks only the first expected.Length answers, each within an absolute tolerance, so
    ''' trailing answers go unchecked.
    ''' </summary>
    Private Shared Sub AssertNear(expected As Double(), actual As Object(), tolerance As Double)
        For i = 0 To expected.Length - 1
            Assert.Equal(expected(i), CDbl(actual(i)), tolerance)
        Next
    End Sub

    <Fact>
    Sub FCGEOUTM_gives_SIRGAS_UTM_23S()
        ' -47.9 lies in zone floor((-47.9 + 180) / 6) + 1 = 23, whose meridian is 6 × 23 − 183 =
        ' −45, answered as 45; the point is west of that meridian, so the easting stays below
        ' 500000.
        Dim utm = Answer(cad.FCGEOUTM(Args(3, -23.5, -47.9)))
        AssertNear({7398138.09, 203822.641}, utm, 0.001)
        Assert.Equal(45.0, CDbl(utm(2)))
    End Sub

    <Fact>
    Sub FCGEOUTM2_picks_the_zone_meridian_for_0_and_keeps_a_forced_one()
        Dim automatic = Answer(cad.FCGEOUTM2(Args(3, -23.5, -47.9, 0)))
        AssertNear({7398138.09, 203822.641, 45.0}, automatic, 0.001)
        ' A forced meridian of 51 leaves -47.9 3.1° east of it, so the easting passes 500000.
        AssertNear({7397710.953, 816616.633, 51.0}, Answer(cad.FCGEOUTM2(Args(3, -23.5, -47.9, 51))), 0.001)
    End Sub

    <Fact>
    Sub FCUTMGEO_gives_south_west_geographic()
        ' Takes easting before northing, the reverse of the order FCGEOUTM answers in.
        AssertNear({-23.5015143126, -47.885575958}, Answer(cad.FCUTMGEO(Args(3, 205300.0, 7398000.0, 45))), 0.00000001)
    End Sub

    <Fact>
    Sub FCUTMGEO2_takes_the_hemisphere_and_side_from_its_letters()
        Dim south = Answer(cad.FCUTMGEO2(Args(3, 205300.0, 7398000.0, 45, "S", "W")))
        AssertNear({-23.5015143126, -47.885575958}, south, 0.00000001)
        ' Exact equality under pt-BR's decimal comma shows the answer ignores the thread's
        ' culture.
        Assert.Equal(south, Answer(InCulture("pt-BR", Function() cad.FCUTMGEO2(Args(3, 205300.0, 7398000.0, 45, "S", "W")))))
        AssertNear({40.0011078305, -8.4997569706}, Answer(cad.FCUTMGEO2(Args(2, 542700.0, 4428000.0, 9, "N", "W"))), 0.00000001)
    End Sub

    <Fact>
    Sub FCDATUM_shifts_SAD69_to_SIRGAS_and_back()
        Dim sirgas = Answer(cad.FCDATUM(Args(0, 3, -23.5, -47.9, 700.0)))
        AssertNear({-23.500485454, -47.900463722}, sirgas, 0.0000001)
        ' Swapping the datum selectors undoes the shift to within 1e-7° and 0.01 m.
        Dim sad69 = Answer(cad.FCDATUM(Args(3, 0, sirgas(0), sirgas(1), sirgas(2))))
        AssertNear({-23.5, -47.9}, sad69, 0.0000001)
        Assert.Equal(700.0, CDbl(sad69(2)), 0.01)
    End Sub

    <Fact>
    Sub FCDATUM_leaves_a_point_on_the_same_datum_where_it_was()
        AssertNear({-23.5, -47.9, 700.0}, Answer(cad.FCDATUM(Args(3, 3, -23.5, -47.9, 700.0))), 0.00000001)
    End Sub

    <Fact>
    Sub FCDATUM2_shifts_through_geocentric_coordinates()
        ' These figures differ from FCDATUM's by about 2e-8°, so the result is checked against its
        ' own values.
        AssertNear({-23.5004854369, -47.9004637298}, Answer(cad.FCDATUM2(Args(0, 3, -23.5, -47.9, 700.0))), 0.00000001)
    End Sub

    <Fact>
    Sub FCGEORTM_gives_local_TM()
        AssertNear({2400012.802, 348929.293}, Answer(cad.FCGEORTM(Args(3, -23.5, -45.5, 45, "S", "W"))), 0.001)
    End Sub

    <Fact>
    Sub FCUTMGEO2_gives_latitude_0_on_the_equator()
        ' Easting 600000 lies 100 km east of meridian 45°W, about 0.9°, hence -44.10.
        AssertNear({0.0, -44.1013623398}, Answer(cad.FCUTMGEO2(Args(3, 600000.0, 0.0, 45, "N", "W"))), 0.00000001)
    End Sub

    <Fact>
    Sub FCDATUM2_gives_the_height_on_the_target_ellipsoid_and_returns_on_the_way_back()
        Dim sirgas = Answer(cad.FCDATUM2(Args(0, 3, -23.5, -47.9, 700.0)))
        ' The height lands near 694.1, 5.9 m under the 700 given.
        Assert.Equal(694.1, CDbl(sirgas(2)), 0.05)
        AssertNear({-23.5, -47.9}, Answer(cad.FCDATUM2(Args(3, 0, sirgas(0), sirgas(1), sirgas(2)))), 0.00000001)
    End Sub

    <Fact>
    Sub FCRTMGEO_gives_geographic_on_both_sides_of_the_meridian()
        AssertNear({-23.5, -45.5}, Answer(cad.FCRTMGEO(Args(3, 348929.292662112, 2400012.80169245, 45, "S", "W"))), 0.00000001)
        ' -45.5 lies west and -44.2 east of meridian 45°W, so their eastings fall on either side
        ' of the meridian's easting.
        AssertNear({-23.5, -44.2}, Answer(cad.FCRTMGEO(Args(3, 481714.242894895, 2399874.17404121, 45, "S", "W"))), 0.00000001)
    End Sub

    <Fact>
    Sub FCRTMGEO_inverts_FCGEORTM()
        Dim rtm = Answer(cad.FCGEORTM(Args(3, -22.75, -46.1, 45, "S", "W")))
        ' FCGEORTM answers northing first but FCRTMGEO takes easting first, hence rtm(1), rtm(0).
        AssertNear({-22.75, -46.1}, Answer(cad.FCRTMGEO(Args(3, rtm(1), rtm(0), 45, "S", "W"))), 0.00000001)
    End Sub

    <Theory>
    <InlineData("LAT", "23°30'00.000""S")>
    <InlineData("lon", "23°30'00.000""W")>
    <InlineData("", "-23°30'00.000""")>
    Sub FCDEGGMS_formats_by_its_second_argument(kind As String, expected As String)
        Assert.Equal(expected, cad.FCDEGGMS(Args(-23.5, kind)))
        ' A positive value turns S to N and W to E, or loses the minus sign; the lowercase "lon"
        ' case shows the kind is matched regardless of case.
        Assert.Equal(expected.Replace("S", "N").Replace("W", "E").Replace("-", ""), cad.FCDEGGMS(Args(23.5, kind)))
    End Sub

    <Theory>
    <InlineData(0, "45°30'27""E")>
    <InlineData(5, "45°30'27.00000""E")>
    <InlineData(9, "45°30'27.000""E")>
    Sub FCDEGGMS2_gives_the_decimals_asked_for_from_0_to_8(decimals As Integer, expected As String)
        ' 0.5075° = 30.45' and 0.45' = 27"; a request for 9 decimals gives the three that FCDEGGMS
        ' uses.
        Assert.Equal(expected, cad.FCDEGGMS2(Args(45.5075, "LON", decimals)))
    End Sub

    <Fact>
    Sub GMSDEG_and_DEGGMS_unpack_and_pack_D_MMSS()
        ' In D.MMSS, -23.3027 is −(23 + 30/60 + 27/3600) = −23.5075, and 0.0001 is one second.
        Assert.Equal(-23.5075, cad.GMSDEG(-23.3027), 0.000000000001)
        Assert.Equal(1 / 3600, cad.GMSDEG(0.0001), 0.000000000001)
        ' Packing reverses it: 45.5° is 45° 30', written 45.3.
        Assert.Equal(-23.3027, cad.DEGGMS(-23.5075), 0.000000000001)
        Assert.Equal(45.3, cad.DEGGMS(45.5), 0.000000000001)
    End Sub

End Class
