' Stands in for UPLib: a little-endian writer for the exported files.
Public Class UnBinaryWriter
    Inherits IO.BinaryWriter

    Public Sub New(ByVal output As IO.Stream)
        MyBase.New(output)
    End Sub

    ''' <summary>
    ''' ASCII text, cut or zero-padded to exactly length bytes.
    ''' </summary>
    Public Sub WriteFixedString(ByVal text As String, ByVal length As Integer)
        Dim bytes(length - 1) As Byte
        System.Text.Encoding.ASCII.GetBytes(text, 0, Math.Min(text.Length, length), bytes, 0)
        Write(bytes)
    End Sub

    Public Sub WriteInt32(ByVal value As Integer)
        Write(value)
    End Sub

    Public Sub WriteUInt32(ByVal value As UInteger)
        Write(value)
    End Sub

    Public Sub WriteUInt16(ByVal value As UShort)
        Write(value)
    End Sub

    Public Sub WriteSingle(ByVal value As Single)
        Write(value)
    End Sub

    Public Sub WriteByte(ByVal value As Byte)
        Write(value)
    End Sub

    Public Sub WriteVector(ByVal v As Vector)
        Write(v.X)
        Write(v.Y)
        Write(v.Z)
    End Sub
End Class
