Imports System.IO
Imports Xunit

Public Class ExportTests
    Private Shared Function Export(ByVal p As TestPackage) As String
        Dim dir As String = TestPackage.NewFolder()
        TestPackage.ExportAll(p.Save(Path.Combine(dir, "test.ukx")), dir)
        Return dir
    End Function

    <Fact>
    Public Sub ExportAllWritesOnePskPerSkeletalMesh()
        Dim p As New TestPackage
        p.Add("SkeletalMesh", "Hero", p.Mesh(0))
        p.Add("Texture", "Skin", New Byte() {})
        p.Add("SkeletalMesh", "Crate", p.Mesh(0))
        Dim dir As String = Export(p)

        Assert.Equal({"Crate.psk", "Hero.psk"}, Directory.GetFiles(dir, "*.ps?").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Dim chunks As Dictionary(Of String, Chunk) = Chunk.ReadAll(Path.Combine(dir, "Hero.psk"))
        Assert.Equal({"ACTRHEAD", "PNTS0000", "VTXW0000", "FACE0000", "MATT0000", "REFSKELT", "RAWWEIGHTS"}, chunks.Keys)
        Assert.Equal({0, 12, 16, 12, 88, 120, 12}, chunks.Values.Select(Function(c) c.RecordSize))
        Assert.Equal({0, 3, 3, 1, 1, 3, 3}, chunks.Values.Select(Function(c) c.Count))
        Assert.Equal(30.0F, chunks("PNTS0000").Float(1, 8))
        Assert.Equal(0.5F, chunks("VTXW0000").Float(1, 4))
        Assert.Equal(0.75F, chunks("VTXW0000").Float(1, 8))
        Assert.Equal("Head", chunks("REFSKELT").Str(2))
        Assert.Equal(32768 / 65535, chunks("RAWWEIGHTS").Float(1, 0), 5)
        Assert.Equal(1, chunks("RAWWEIGHTS").Int(1, 4))
    End Sub

    Private Shared Function MeshWithAnimation() As Dictionary(Of String, Chunk)
        Dim p As New TestPackage
        p.Add("SkeletalMesh", "Hero", p.Mesh(2))
        p.Add("MeshAnimation", "HeroAnims", p.Animation())
        Return Chunk.ReadAll(Path.Combine(Export(p), "HeroAnims.psa"))
    End Function

    <Fact>
    Public Sub ExportAllWritesTheDefaultAnimationAsPsa()
        Dim chunks As Dictionary(Of String, Chunk) = MeshWithAnimation()

        Assert.Equal({"ANIMHEAD", "BONENAMES", "ANIMINFO", "ANIMKEYS"}, chunks.Keys)
        Assert.Equal({"Root", "Spine", "Head"}, Enumerable.Range(0, 3).Select(Function(i) chunks("BONENAMES").Str(i)))
        Dim info As Chunk = chunks("ANIMINFO")
        Assert.Equal({"Base", "Walk"}, {info.Str(0), info.Str(1)})
        Assert.Equal({0, 2, 2, 4}, {info.Int(0, 160), info.Int(0, 164), info.Int(1, 160), info.Int(1, 164)})
        ' Walk's second frame, at time 0.25, for bone Head: halfway between its two keys.
        Dim keys As Chunk = chunks("ANIMKEYS")
        Assert.Equal(18, keys.Count)
        Assert.Equal({4.0F, 0, 2.0F, 0.25F}, {keys.Float(11, 0), keys.Float(11, 4), keys.Float(11, 8), keys.Float(11, 28)})
        Dim q As Single() = Enumerable.Range(0, 4).Select(Function(i) keys.Float(11, 12 + 4 * i)).ToArray()
        Assert.Equal(Math.Sqrt(0.5), q(0), 5)
        Assert.Equal(1.0, Math.Sqrt(q.Sum(Function(x) x * x)), 5)
        ' Bone Root's single rotation key holds while its position moves, in Walk's second frame and
        ' in Base's, whose keys are written as they are.
        Assert.Equal({4.0F, 0, 0, 0, 0, 0, 1.0F}, Enumerable.Range(0, 7).Select(Function(i) keys.Float(9, 4 * i)))
        Assert.Equal({8.0F, 0, 0, 0, 0, 0, 1.0F}, Enumerable.Range(0, 7).Select(Function(i) keys.Float(3, 4 * i)))
    End Sub

    <Fact>
    Public Sub CheckedBoxLeavesOutTheBaseSequence()
        Dim box As Windows.Forms.CheckBox = Global.U2E3SkeletalExtract.My.MyProject.Forms.Form1.cbNoBaseAnim
        box.Checked = True
        Try
            Dim chunks As Dictionary(Of String, Chunk) = MeshWithAnimation()
            Dim info As Chunk = chunks("ANIMINFO")
            Assert.Equal(1, info.Count)
            Assert.Equal("Walk", info.Str(0))
            Assert.Equal({0, 4}, {info.Int(0, 160), info.Int(0, 164)})
            Assert.Equal(12, chunks("ANIMKEYS").Count)
        Finally
            box.Checked = False
        End Try
    End Sub

    <Fact>
    Public Sub SharedAnimationIsWrittenOnceAndNeverOverwritten()
        Dim p As New TestPackage
        p.Add("SkeletalMesh", "Hero", p.Mesh(3))
        p.Add("SkeletalMesh", "Sidekick", p.Mesh(3))
        p.Add("MeshAnimation", "HeroAnims", p.Animation())
        Dim dir As String = Export(p)
        Assert.Equal({"HeroAnims.psa"}, Directory.GetFiles(dir, "*.psa").Select(Function(f) Path.GetFileName(f)))

        File.WriteAllText(Path.Combine(dir, "HeroAnims.psa"), "kept")
        TestPackage.ExportAll(Path.Combine(dir, "test.ukx"), dir)
        Assert.Equal("kept", File.ReadAllText(Path.Combine(dir, "HeroAnims.psa")))
    End Sub

    <Fact>
    Public Sub MalformedExportsStopTheExport()
        Dim p As New TestPackage
        p.Add("SkeletalMesh", "Hero", p.Mesh(0, extraByte:=True))
        Assert.Equal("Serial size mismatch", Assert.Throws(Of Exception)(Function() Export(p)).Message)

        p = New TestPackage
        p.Add("SkeletalMesh", "Hero", p.Mesh(2))
        p.Add("MeshAnimation", "HeroAnims", p.Animation(extraByte:=True))
        Assert.Equal("Serial size mismatch", Assert.Throws(Of Exception)(Function() Export(p)).Message)

        ' The mesh reads one material, so material 1 does not exist.
        p = New TestPackage
        p.Add("SkeletalMesh", "Hero", p.Mesh(0, faceMaterial:=1))
        Assert.Equal("Assertion failed", Assert.Throws(Of Exception)(Function() Export(p)).Message)
    End Sub
End Class
