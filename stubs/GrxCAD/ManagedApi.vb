' Stand-in for the CAD's managed API (GstarCAD, namespace GrxCAD): only the members the plug-in uses.

Namespace Runtime

    ''' <summary>Implemented by a plug-in class that the CAD creates when it loads the assembly.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Makes a method callable from AutoLISP under its global name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class LispFunctionAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
    End Class

End Namespace

Namespace DatabaseServices

    ''' <summary>One Lisp value: 5001 a real, 5003 a short integer, 5010 a long one, 5005 a string.</summary>
    Public Structure TypedValue
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub

        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
    End Structure

    ''' <summary>The arguments of a Lisp call, or the list a function hands back.</summary>
    Public Class ResultBuffer
        Private ReadOnly values As TypedValue()

        Public Sub New(ParamArray values As TypedValue())
            Me.values = values
        End Sub

        Public Function AsArray() As TypedValue()
            Return values
        End Function
    End Class

End Namespace

Namespace EditorInput

    ''' <summary>The command line's editor; the plug-in only declares a field of this type.</summary>
    Public NotInheritable Class Editor
    End Class

End Namespace
