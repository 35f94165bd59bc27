' Stands in for UPLib: a reader for the engine's little-endian data, with its compact integers,
' vectors, rotators and property blocks.
Public Class UnBinaryReader
    Inherits IO.BinaryReader
    Private ReadOnly Pkg As PackageClasses.Package

    Public Sub New(ByVal input As IO.Stream, ByVal pkg As PackageClasses.Package)
        MyBase.New(input)
        Me.Pkg = pkg
    End Sub

    ''' <summary>
    ''' First byte: 0x80 the sign, 0x40 "more", the low 6 bits; then up to four bytes of 7 bits
    ''' each, 0x80 "more".
    ''' </summary>
    Public Function ReadCompact() As Integer
        Dim b As Byte = ReadByte()
        Dim negative As Boolean = (b And &H80) <> 0
        Dim value As Integer = b And &H3F
        Dim more As Boolean = (b And &H40) <> 0
        Dim shift As Integer = 6
        While more And shift <= 27
            b = ReadByte()
            value = value Or ((b And &H7F) << shift)
            more = (b And &H80) <> 0
            shift += 7
        End While
        Return If(negative, -value, value)
    End Function

    Public Function ReadInts(ByVal count As Integer) As Integer()
        Dim values(count - 1) As Integer
        For i As Integer = 0 To count - 1
            values(i) = ReadInt32()
        Next
        Return values
    End Function

    Public Function ReadVector() As Vector
        Dim v As Vector
        v.X = ReadSingle()
        v.Y = ReadSingle()
        v.Z = ReadSingle()
        Return v
    End Function

    Public Function ReadRotator() As Rotator
        Dim r As Rotator
        r.Pitch = ReadInt32()
        r.Yaw = ReadInt32()
        r.Roll = ReadInt32()
        Return r
    End Function

    ''' <summary>
    ''' Skips the tagged properties up to the name None.
    ''' </summary>
    Public Sub ReadProperties()
        Do
            Dim name As String = Pkg.GetName(ReadCompact())
            If name = "None" Then Exit Do
            Dim info As Byte = ReadByte()
            Dim type As Integer = info And &HF
            If type = 10 Then ReadCompact() ' struct name
            Dim size As Integer
            Select Case (info >> 4) And 7
                Case 0 : size = 1
                Case 1 : size = 2
                Case 2 : size = 4
                Case 3 : size = 12
                Case 4 : size = 16
                Case 5 : size = ReadByte()
                Case 6 : size = ReadUInt16()
                Case 7 : size = ReadInt32()
            End Select
            ' A bool's value is the array flag itself, with no value bytes.
            If type = 3 Then Continue Do
            If (info And &H80) <> 0 Then
                Dim index As Byte = ReadByte()
                If (index And &HC0) = &HC0 Then
                    ReadBytes(3)
                ElseIf (index And &H80) <> 0 Then
                    ReadByte()
                End If
            End If
            BaseStream.Position += size
        Loop
    End Sub
End Class
