Imports U2E3SkeletalExtract

''' <summary>
''' Writes package files for the tests in the layout the engine uses (version 118), and reads the
''' exported chunks back.
''' </summary>
Friend Class TestPackage
    ' Fillers push the later names past 63, so their indices take two-byte compacts.
    Private ReadOnly Names As New List(Of String)(New String() {"None", "Core", "Class", "Package", "SkeletalMesh", "MeshAnimation", "Texture"}.Concat(Enumerable.Range(0, 60).Select(Function(i) "Filler" & i)))
    Private ReadOnly Exports As New List(Of Tuple(Of Integer, String, Byte()))

    Function Name(ByVal text As String) As Integer
        If Not Names.Contains(text) Then Names.Add(text)
        Return Names.IndexOf(text)
    End Function

    ''' <summary>
    ''' Adds an export of class SkeletalMesh, MeshAnimation or Texture and gives its 1-based index.
    ''' </summary>
    Function Add(ByVal className As String, ByVal objectName As String, ByVal body As Byte()) As Integer
        Name(objectName)
        Exports.Add(Tuple.Create(-2 - Array.IndexOf({"SkeletalMesh", "MeshAnimation", "Texture"}, className), objectName, body))
        Return Exports.Count
    End Function

    Function Save(ByVal fileName As String) As String
        Dim f As New Body
        f.Write(New Byte(47) {})
        Dim nameOffset As Integer = CInt(f.BaseStream.Position)
        For Each n As String In Names
            f.Compact(n.Length + 1) : f.Write(Text.Encoding.ASCII.GetBytes(n & vbNullChar)) : f.Write(0UI)
        Next
        Dim importOffset As Integer = CInt(f.BaseStream.Position)
        f.Compact(1) : f.Compact(Name("Package")) : f.Write(0) : f.Compact(Name("Core"))
        For Each c As String In {"SkeletalMesh", "MeshAnimation", "Texture"}
            f.Compact(1) : f.Compact(2) : f.Write(-1) : f.Compact(Name(c))
        Next
        Dim dataOffsets As New List(Of Integer)
        For Each e In Exports
            dataOffsets.Add(CInt(f.BaseStream.Position)) : f.Write(e.Item3)
        Next
        Dim exportOffset As Integer = CInt(f.BaseStream.Position)
        For i As Integer = 0 To Exports.Count - 1
            f.Compact(Exports(i).Item1) : f.Compact(0) : f.Write(0) : f.Compact(Name(Exports(i).Item2)) : f.Write(0UI)
            f.Compact(Exports(i).Item3.Length)
            If Exports(i).Item3.Length > 0 Then f.Compact(dataOffsets(i))
        Next
        f.BaseStream.Position = 0
        f.Write(&H9E2A83C1UI) : f.Write(118US) : f.Write(0US) : f.Write(1UI)
        For Each v As Integer In {Names.Count, nameOffset, Exports.Count, exportOffset, 4, importOffset}
            f.Write(v)
        Next
        IO.File.WriteAllBytes(fileName, f.ToArray())
        Return fileName
    End Function

    ''' <summary>
    ''' A mesh of three points, one face, three wedges and three bones (Root, Spine, Head), led by a
    ''' property block with each size code the engine writes.
    ''' </summary>
    Function Mesh(ByVal defaultAnimation As Integer, Optional ByVal faceMaterial As UShort = 0, Optional ByVal extraByte As Boolean = False) As Byte()
        Dim b As New Body
        b.Compact(Name("LODStyle")) : b.Write(CByte(&H1)) : b.Write(CByte(7))
        b.Compact(Name("DrawScale3D")) : b.Write(CByte(&H3A)) : b.Compact(Name("Vector")) : b.Floats(1, 2, 3)
        b.Compact(Name("bHidden")) : b.Write(CByte(&H83))
        b.Compact(Name("Tags")) : b.Write(CByte(&HD5)) : b.Write(CByte(3)) : b.Write(CByte(1)) : b.Write(New Byte(2) {})
        b.Compact(Name("Tags")) : b.Write(CByte(&HE2)) : b.Write(300US) : b.Write(CByte(&H82)) : b.Write(CByte(0)) : b.Write(New Byte(299) {})
        b.Compact(Name("Tags")) : b.Write(CByte(&HF2)) : b.Write(4) : b.Write(New Byte() {&HC0, 0, 1, 2}) : b.Write(0)
        b.Compact(Name("None"))
        b.Write(New Byte(44) {})
        b.Compact(0) : b.Compact(0) : b.Compact(1) : b.Compact(4)
        b.Floats(1, 1, 1, 0, 0, 0) : b.Write(0) : b.Write(0) : b.Write(0)
        b.Compact(3) : b.Shorts(0, 1, 2)
        b.Compact(1) : b.Shorts(0)
        b.Compact(1) : b.Shorts(0, 1, 2, faceMaterial)
        b.Compact(3) : b.Shorts(0, 1, 2)
        b.Compact(3)
        b.Shorts(0) : b.Write(New Byte() {0, 0}) : b.Shorts(1) : b.Write(New Byte() {128, 64}) : b.Shorts(2) : b.Write(New Byte() {255, 0})
        b.Compact(1) : b.Write(0UI) : b.Write(0)
        b.Floats(1, 0.5, 1) : b.Write(10) : b.Floats(0.5, 0)
        b.Compact(3) : b.Floats(0, 0, 0, 10, 20, 30, 0, 10, 0)
        b.Compact(3)
        For i As Integer = 0 To 2
            b.Compact(Name({"Root", "Spine", "Head"}(i))) : b.Write(0UI)
            b.Floats(0, 0, 0, 1, 0, 0, i * 5, 1, 2, 3, 4) : b.Write(If(i < 2, 1, 0)) : b.Write(Math.Max(i - 1, 0))
        Next
        b.Compact(3) : b.Shorts(0, 1, 0, 0, 1, 1, 0, 0, 2, 1, 0, 0)
        b.Compact(3) : b.Shorts(0, 65535, 1, 32768, 2, 65535)
        b.Compact(defaultAnimation) : b.Write(0) : b.Write(-1)
        b.Floats(0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0, 1)
        If extraByte Then b.Write(CByte(0))
        Return b.ToArray()
    End Function

    ''' <summary>
    ''' Bones Root, Spine and Head, and two sequences with the same two keys a bone, at times 0 and
    ''' 0.5: Base, of two frames, takes them as they are, while Walk resamples them to four frames.
    ''' Root's tracks hold one rotation key for both times.
    ''' </summary>
    Function Animation(Optional ByVal extraByte As Boolean = False) As Byte()
        Dim b As New Body
        b.Compact(Name("None"))
        b.Compact(3)
        For i As Integer = 0 To 2
            b.Compact(Name({"Root", "Spine", "Head"}(i))) : b.Write(0UI) : b.Write(Math.Max(i - 1, 0))
        Next
        b.Compact(2)
        For seq As Integer = 0 To 1
            b.Floats(0, 0, 0, 1) : b.Write(0) : b.Write(0UI)
            b.Compact(3) : b.Write(0) : b.Write(1) : b.Write(2)
            b.Compact(3)
            For bone As Integer = 0 To 2
                b.Write(0UI)
                b.Compact(If(bone = 0, 1, 2)) : b.Floats(0, 0, 0, 1) : If bone > 0 Then b.Floats(1, 0, 0, 0)
                b.Compact(2) : b.Floats(0, 0, bone, 8, 0, bone)
                b.Compact(2) : b.Floats(0, 0.5)
            Next
            b.Write(0UI) : b.Compact(0) : b.Compact(0) : b.Compact(0)
        Next
        b.Compact(2)
        For Each seq As String In {"Base", "Walk"}
            b.Compact(Name(seq)) : b.Compact(Name("Default"))
            b.Compact(0) : b.Compact(0) : b.Compact(0) : b.Compact(0) : b.Compact(0)
            b.Write(0) : b.Write(If(seq = "Base", 2, 4))
            b.Compact(1) : b.Floats(0.5) : b.Compact(Name("FootStep"))
            b.Floats(30)
        Next
        If extraByte Then b.Write(CByte(0))
        Return b.ToArray()
    End Function

    ''' <summary>
    ''' Saves every SkeletalMesh export of the package into dir, as Form1's Export all does.
    ''' </summary>
    Shared Sub ExportAll(ByVal fileName As String, ByVal dir As String)
        Dim pkg As New UPLib.PackageClasses.Package(fileName)
        For Each exp As UPLib.PackageClasses.ExportTableItem In pkg.ExportTable
            If exp.ClassNameStr = "SkeletalMesh" Then
                Dim skelemesh As New SkeletalMesh(exp)
                skelemesh.Save(dir)
            End If
        Next
    End Sub

    Shared Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function
End Class

Friend Class Body
    Inherits IO.BinaryWriter

    Sub New()
        MyBase.New(New IO.MemoryStream)
    End Sub

    Sub Compact(ByVal value As Integer)
        Dim v As Integer = Math.Abs(value)
        Write(CByte(If(value < 0, &H80, 0) Or (v And &H3F) Or If(v >= &H40, &H40, 0)))
        v >>= 6
        While v > 0
            Write(CByte((v And &H7F) Or If(v >= &H80, &H80, 0)))
            v >>= 7
        End While
    End Sub

    Sub Floats(ByVal ParamArray values As Single())
        For Each v As Single In values
            Write(v)
        Next
    End Sub

    Sub Shorts(ByVal ParamArray values As UShort())
        For Each v As UShort In values
            Write(v)
        Next
    End Sub

    Function ToArray() As Byte()
        Return CType(BaseStream, IO.MemoryStream).ToArray()
    End Function
End Class

''' <summary>
''' One chunk of an exported .psk or .psa: its record size, record count and records.
''' </summary>
Friend Class Chunk
    Public RecordSize, Count As Integer
    Public Records As Byte()

    Shared Function ReadAll(ByVal fileName As String) As Dictionary(Of String, Chunk)
        Dim chunks As New Dictionary(Of String, Chunk)
        Using r As New IO.BinaryReader(IO.File.OpenRead(fileName))
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name As String = Text.Encoding.ASCII.GetString(r.ReadBytes(20)).TrimEnd(vbNullChar)
                r.ReadInt32()
                Dim c As New Chunk With {.RecordSize = r.ReadInt32(), .Count = r.ReadInt32()}
                c.Records = r.ReadBytes(c.RecordSize * c.Count)
                chunks.Add(name, c)
            End While
        End Using
        Return chunks
    End Function

    Function Int(ByVal record As Integer, ByVal offset As Integer) As Integer
        Return BitConverter.ToInt32(Records, record * RecordSize + offset)
    End Function

    Function Float(ByVal record As Integer, ByVal offset As Integer) As Single
        Return BitConverter.ToSingle(Records, record * RecordSize + offset)
    End Function

    Function Str(ByVal record As Integer) As String
        Return Text.Encoding.ASCII.GetString(Records, record * RecordSize, 64).TrimEnd(vbNullChar)
    End Function
End Class
