Imports GrxCAD.DatabaseServices

''' <summary>Builds a Lisp call's arguments as the CAD types them, and reads its answer.</summary>
Module Lisp

    Function Args(ParamArray values As Object()) As ResultBuffer
        Return New ResultBuffer(values.Select(AddressOf Typed).ToArray())
    End Function

    Private Function Typed(value As Object) As TypedValue
        If TypeOf value Is String Then Return New TypedValue(5005, value)
        If TypeOf value Is Integer Then Return New TypedValue(5003, CShort(value))
        Return New TypedValue(5001, CDbl(value))
    End Function

    Function Answer(result As ResultBuffer) As Object()
        Return result.AsArray().Select(Function(v) v.Value).ToArray()
    End Function

    ''' <summary>Makes a call in a CAD that runs under the named culture, such as pt-BR with its decimal comma.</summary>
    Function InCulture(Of T)(name As String, lispCall As Func(Of T)) As T
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
        Try
            Return lispCall()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Function

End Module
