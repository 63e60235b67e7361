Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Xunit

''' <summary>FCUTMGEO3 and FCGEOUTM3 through the stand-in batch files in stubs/ (GDAL's gdaltransform).</summary>
Public Class GdalTests

    Private ReadOnly cad As New ClassFCDATUM()
    ''' <summary>
    ''' CallerFilePath fills in this source file's compile-time path; the stubs folder two levels up
    ''' is returned with a trailing slash.
    ''' </summary>
    Private ReadOnly stubs As String = StubsFolder()

    Private Shared Function StubsFolder(<CallerFilePath> Optional source As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(source), "..", "..", "stubs")) & "/"
    End Function

    ''' <summary>
    ''' The figures come back as text, read with the invariant culture's decimal point.
    ''' </summary>
    Private Shared Function Number(value As Object) As Double
        Return Double.Parse(CStr(value), CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Sub FCUTMGEO3_reads_latitude_and_longitude_from_the_batch()
        ' Northing and easting go in as text, the easting with a decimal comma; the third answer
        ' is 1 here and 0 in the failing calls below.
        Dim geo = Answer(cad.FCUTMGEO3(Args(stubs, 3, "7398000.0", "205300,0")))
        Assert.Equal(-23.5015143125859, Number(geo(0)), 0.00000001)
        Assert.Equal(-47.885575958019, Number(geo(1)), 0.00000001)
        Assert.Equal(1, CInt(geo(2)))
    End Sub

    <Fact>
    Sub FCGEOUTM3_reads_northing_and_easting_from_the_batch()
        ' Takes longitude before latitude, unlike FCGEOUTM; the northing comes back as a Double,
        ' and pt-BR gives the same answer.
        Dim utm = Answer(cad.FCGEOUTM3(Args(stubs, 3, -47.9, -23.5)))
        Assert.Equal(7398138.0903, Number(utm(0)), 0.001)
        Assert.Equal(203822.6406, Number(utm(1)), 0.001)
        Assert.Equal(1, CInt(utm(2)))
        Assert.IsType(Of Double)(utm(0))
        Assert.Equal(utm, Answer(InCulture("pt-BR", Function() cad.FCGEOUTM3(Args(stubs, 3, -47.9, -23.5)))))
    End Sub

    <Fact>
    Sub FCUTMGEO3_answers_0_for_a_selector_without_a_code_and_for_a_folder_without_the_batch()
        ' A good answer first, so that the failing calls can't read it back.
        cad.FCUTMGEO3(Args(stubs, 3, "7398000.0", "205300,0"))
        ' Selector 2 and a folder lacking the batch both give text zeros and an integer 0.
        Assert.Equal(New Object() {"0", "0", 0}, Answer(cad.FCUTMGEO3(Args(stubs, 2, "7398000.0", "205300,0"))))
        Assert.Equal(New Object() {"0", "0", 0}, Answer(cad.FCUTMGEO3(Args(Path.GetTempPath(), 3, "7398000.0", "205300,0"))))
    End Sub

End Class
