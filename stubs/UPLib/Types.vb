' Stands in for UPLib: the engine's vector and rotator, the checks the parsers use, and the mesh
' base class.
Public Structure Vector
    Public X, Y, Z As Single

    Public Shared Operator +(ByVal a As Vector, ByVal b As Vector) As Vector
        Return New Vector With {.X = a.X + b.X, .Y = a.Y + b.Y, .Z = a.Z + b.Z}
    End Operator

    Public Shared Operator -(ByVal a As Vector, ByVal b As Vector) As Vector
        Return New Vector With {.X = a.X - b.X, .Y = a.Y - b.Y, .Z = a.Z - b.Z}
    End Operator

    Public Shared Operator *(ByVal a As Vector, ByVal s As Single) As Vector
        Return New Vector With {.X = a.X * s, .Y = a.Y * s, .Z = a.Z * s}
    End Operator

    Public Function IsWeird() As Boolean
        Return Utils.IsNumWeird(X) Or Utils.IsNumWeird(Y) Or Utils.IsNumWeird(Z)
    End Function
End Structure

Public Structure Rotator
    Public Pitch, Yaw, Roll As Integer
End Structure

Public NotInheritable Class Utils
    Public Shared Sub Assert(ByVal condition As Boolean, Optional ByVal message As String = "")
        If Not condition Then Throw New Exception(If(message = "", "Assertion failed", message))
    End Sub

    ''' <summary>
    ''' NaN, infinite, or beyond a million units, which no mesh, key or rate reaches, so a value this
    ''' large means a misaligned read.
    ''' </summary>
    Public Shared Function IsNumWeird(ByVal value As Single) As Boolean
        Return Single.IsNaN(value) Or Single.IsInfinity(value) Or Math.Abs(value) > 1000000.0F
    End Function

    ''' <summary>
    ''' Names compare without regard to case.
    ''' </summary>
    Public Shared Function StrEq(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Namespace ResExporters
    Public Class Mesh
        Public VertData As Integer()
        Public Tris As Integer()
        Public Textures As New List(Of Integer)
        Public Scale As Vector
        Public Origin As Vector
        Public RotOrigin As Rotator
    End Class
End Namespace
