' Parses a skeletal mesh export from a package into the inherited mesh fields plus points, a
' reference skeleton and bone weights, then writes them to a .psk file and, when a default
' animation is linked, that animation to a .psa file. The constructor reads every field in stream
' order and asserts on counts and values as it goes. It throws if reading does not end exactly at
' the export's size. Save relies on links set up by that parse: wedges index Points, faces index
' wedges and materials, and each BoneWeightIdx entry, at the same position as its bone in
' RefSkeleton, selects a run of BoneWeights.
Imports UPLib

Public Class SkeletalMesh : Inherits LodMesh
    'Header Data
    Public Obj As UPLib.PackageClasses.ExportTableItem

    'Data
    Public ExtWedges As New List(Of MeshExtWedge)
    Public Points As New List(Of UPLib.Vector)
    Public RefSkeleton As New List(Of MeshBone)
    ''' <summary>
    ''' One entry per reference bone; WeightIndex and Number pick out the slice of BoneWeights that
    ''' belongs to the bone at the same list position.
    ''' </summary>
    Public BoneWeightIdx As New List(Of VBoneInfIndex)
    ''' <summary>
    ''' Flat list of point/weight pairs; Save divides each weight by 65535, so a stored 65535
    ''' becomes 1.0.
    ''' </summary>
    Public BoneWeights As New List(Of VBoneInfluence)
    Public LocalPoints As New List(Of Integer)
    Public SkeletalDepth As Integer
    ''' <summary>
    ''' Holds a 1-based index into the package export table; 0 means no animation is linked.
    ''' </summary>
    Public DefaultAnimation As Integer

    Public WeaponBoneIndex As Integer
    Public WeaponAdjust As Coords

    ''' <summary>
    ''' Resets the export stream to its start and lets GetProperties read the property block. The
    ''' header skip below is then relative to wherever GetProperties leaves the stream.
    ''' </summary>
    Public Sub New(ByVal obj As UPLib.PackageClasses.ExportTableItem)
        Form1.SetStatus("Parsing mesh...")

        Dim j, TriCount, TextureCount, CollapsePointCount, FaceLevelCount, FaceCount, CollapseWedgeCount, WedgeCount As Integer
        With obj.Data.R
            Me.Obj = obj

            obj.Data.Position = 0

            obj.GetProperties()

            obj.Data.Position += 45 'We dont need more than Header stuff.
            Dim GeomGroupCount As Integer


            'Triangle Data
            GeomGroupCount = .ReadCompact()
            ' Geometry groups and triangles are both expected to be empty, so VertData gets a
            ' zero-length array and Tris is set directly instead of being read.
            Utils.Assert(GeomGroupCount = 0)
            VertData = .ReadInts(GeomGroupCount) ' Array for material polys. (empty usually)


            TriCount = .ReadCompact()
            Utils.Assert(TriCount = 0)

            'Not read. Seems to be always empty.
            Tris = {}


            TextureCount = .ReadCompact()
            ' At least one texture and at most 255 are expected.
            Utils.Assert(TextureCount > 0 And TextureCount < &H100)
            For j = 0 To TextureCount - 1
                Textures.Add(.ReadCompact())
            Next

            Scale = .ReadVector()
            Origin = .ReadVector()
            RotOrigin = .ReadRotator()


            CollapsePointCount = .ReadCompact()
            Utils.Assert(GeomGroupCount Mod CollapsePointCount = 0)
            For j = 0 To CollapsePointCount - 1
                CollapsePointThus.Add(.ReadUInt16())
            Next

            FaceLevelCount = .ReadCompact()
            Utils.Assert(FaceLevelCount >= 0)
            For j = 0 To FaceLevelCount - 1
                FaceLevel.Add(.ReadUInt16())
            Next

            FaceCount = .ReadCompact()
            Utils.Assert(FaceCount >= 0)
            For j = 0 To FaceCount - 1
                Dim face As New MeshFace
                face.iWedge0 = .ReadUInt16()
                face.iWedge1 = .ReadUInt16()
                face.iWedge2 = .ReadUInt16()
                face.MaterialIndex = .ReadUInt16()
                Faces.Add(face)

                Utils.Assert(face.iWedge0 < &H8000)
                Utils.Assert(face.iWedge1 < &H8000)
                Utils.Assert(face.iWedge2 < &H8000)
                Utils.Assert(face.MaterialIndex < &H8000)
            Next

            CollapseWedgeCount = .ReadCompact()
            Utils.Assert(CollapseWedgeCount >= 0)
            For j = 0 To CollapseWedgeCount - 1
                CollapseWedgeThus.Add(.ReadUInt16())
            Next

            WedgeCount = .ReadCompact()
            ' Each wedge has exactly one collapse entry, so the two counts must agree.
            Utils.Assert(WedgeCount >= 0) : Utils.Assert(WedgeCount = CollapseWedgeCount)
            For j = 0 To WedgeCount - 1
                Dim Wedge As MeshWedge
                Wedge.iVertex = .ReadUInt16()
                'I am not sure whether y=1-v override is a good idea.
                Wedge.TexUV.U = .ReadByte()
                Wedge.TexUV.V = .ReadByte()


                Wedges.Add(Wedge)
            Next

            Dim MaterialCount As Integer
            MaterialCount = .ReadCompact()
            Utils.Assert(MaterialCount >= 0 And MaterialCount <= 200)
            For j = 0 To MaterialCount - 1
                Dim material As MeshMaterial
                material.PolyFlags = .ReadUInt32()
                material.TextureIndex = .ReadInt32()
                Utils.Assert(material.TextureIndex >= 0 And material.TextureIndex <= 200)

                Materials.Add(material)
            Next

            ' This is checked only after the material list is read, because MaterialCount is
            ' unknown while faces are parsed.
            For j = 0 To Faces.Count - 1
                Utils.Assert(Faces(j).MaterialIndex < MaterialCount)
            Next

            MeshScaleMax = .ReadSingle()
            LODHysteresis = .ReadSingle()
            LODStrength = .ReadSingle()
            LODMinVerts = .ReadInt32()
            LODMorph = .ReadSingle()
            LODZDisplace = .ReadSingle()

            ' These are plausibility bounds: a misaligned read would usually yield huge values and
            ' trip them.
            Utils.Assert(MeshScaleMax < 200.0F)
            Utils.Assert(LODHysteresis < 200.0F)
            Utils.Assert(LODStrength < 200.0F)
            Utils.Assert(LODMinVerts < 200)
            Utils.Assert(LODMorph < 200.0F)
            Utils.Assert(LODZDisplace < 200.0F)

            Dim NumPoints As Integer
            NumPoints = .ReadCompact()
            ' There is one point per collapse-point entry; the count also has to fit the 16-bit
            ' wedge vertex indices.
            Utils.Assert(NumPoints = CollapsePointCount)
            Utils.Assert(NumPoints > 0 And NumPoints < 32768)
            For j = 0 To NumPoints - 1
                Points.Add(.ReadVector())

                Utils.Assert(Not Points(j).IsWeird())
            Next

            Dim RefBoneCount As Integer
            RefBoneCount = .ReadCompact()
            Utils.Assert(RefBoneCount >= 0 And RefBoneCount < 32768)
            For j = 0 To RefBoneCount - 1
                Dim MeshBone As MeshBone

                ' Name is an index into the package name table, range-checked below and turned
                ' back into text by GetName in Save.
                MeshBone.Name = .ReadCompact()
                MeshBone.Flags = .ReadUInt32()
                MeshBone.BonePos.Orientation.X = .ReadSingle()
                MeshBone.BonePos.Orientation.Y = .ReadSingle()
                MeshBone.BonePos.Orientation.Z = .ReadSingle()
                MeshBone.BonePos.Orientation.W = .ReadSingle()

                MeshBone.BonePos.Position = .ReadVector()

                MeshBone.BonePos.Length = .ReadSingle()
                MeshBone.BonePos.XSize = .ReadSingle()
                MeshBone.BonePos.YSize = .ReadSingle()
                MeshBone.BonePos.ZSize = .ReadSingle()

                MeshBone.NumChildern = .ReadInt32()
                MeshBone.ParentIndex = .ReadInt32()
                RefSkeleton.Add(MeshBone)

                ' Check names.
                Utils.Assert(MeshBone.Name >= 0 And MeshBone.Name < obj.Pkg.NameTable.Count)

                ' Check values.
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.Orientation.X))
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.Orientation.Y))
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.Orientation.Z))
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.Orientation.W))
                Utils.Assert(Not MeshBone.BonePos.Position.IsWeird())
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.Length))
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.XSize))
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.YSize))
                Utils.Assert(Not Utils.IsNumWeird(MeshBone.BonePos.ZSize))


                Utils.Assert(MeshBone.NumChildern >= 0 And MeshBone.NumChildern < 32768)
                Utils.Assert(MeshBone.ParentIndex >= 0 And MeshBone.ParentIndex < 32768)
            Next

            Dim NumWBIs As Integer
            NumWBIs = .ReadCompact()
            ' There is exactly one weight-index record per reference bone, so the list position
            ' doubles as the bone index when weights are exported.
            Utils.Assert(NumWBIs = RefBoneCount)
            For j = 0 To NumWBIs - 1
                Dim VBoneInfIndex As VBoneInfIndex

                VBoneInfIndex.WeightIndex = .ReadUInt16()
                VBoneInfIndex.Number = .ReadUInt16()
                VBoneInfIndex.DetailA = .ReadUInt16()
                VBoneInfIndex.DetailB = .ReadUInt16()
                BoneWeightIdx.Add(VBoneInfIndex)
            Next

            Dim NumWeights As Integer
            NumWeights = .ReadCompact()

            For j = 0 To NumWeights - 1
                Dim VBoneInfluence As VBoneInfluence
                VBoneInfluence.PointIndex = .ReadUInt16()
                VBoneInfluence.BoneWeight = .ReadUInt16()

                BoneWeights.Add(VBoneInfluence)

                ' Every influence must point at an existing point and carry a nonzero weight.
                Utils.Assert(VBoneInfluence.PointIndex < NumPoints)
                Utils.Assert(VBoneInfluence.BoneWeight > 0)
            Next

            For Each VBoneInfIndex As VBoneInfIndex In BoneWeightIdx
                ' Each bone's slice must end inside the weight list; for example, WeightIndex 10
                ' with Number 5 needs at least 15 weights.
                Utils.Assert((VBoneInfIndex.WeightIndex + VBoneInfIndex.Number) <= NumWeights)
            Next

            DefaultAnimation = .ReadCompact()
            ' A nonzero value is checked to name an export of class MeshAnimation, which Save
            ' later loads from the same slot.
            If DefaultAnimation <> 0 Then Utils.Assert(obj.Pkg.ExportTable(DefaultAnimation - 1).ClassNameStr = "MeshAnimation")

            ' No idea what this is called... just an assumption
            .ReadInt32()

            WeaponBoneIndex = .ReadInt32()
            ' The weapon bone must be below the skeleton size; only the upper bound is checked.
            Utils.Assert(WeaponBoneIndex < RefSkeleton.Count)

            WeaponAdjust.Origin = .ReadVector()
            WeaponAdjust.XAxis = .ReadVector()
            WeaponAdjust.YAxis = .ReadVector()
            WeaponAdjust.ZAxis = .ReadVector()

            ' Check values.
            Utils.Assert(Not WeaponAdjust.Origin.IsWeird())
            Utils.Assert(Not WeaponAdjust.XAxis.IsWeird())
            Utils.Assert(Not WeaponAdjust.YAxis.IsWeird())
            Utils.Assert(Not WeaponAdjust.ZAxis.IsWeird())

            ' The export must be consumed exactly. Leftover or extra bytes mean the assumed layout
            ' did not match, and parsing fails with an exception.
            If (obj.Data.Position <> obj.Data.Size) Then

                Throw New Exception("Serial size mismatch")

            End If
        End With
    End Sub
    ''' <summary>
    ''' Writes rootDir/&lt;object name&gt;.psk and, if an animation is linked, the animation to
    ''' rootDir/&lt;animation name&gt;.psa. It loads the animation first so that a bad animation
    ''' export fails before any file is created.
    ''' </summary>
    Sub Save(ByVal rootDir As String)
        Dim Anims As MeshAnimation = Nothing
        If DefaultAnimation <> 0 Then Anims = New MeshAnimation(Obj.Pkg.ExportTable(DefaultAnimation - 1))

        Form1.SetStatus("Saving mesh...")
        ' FileMode.Create overwrites an existing .psk of the same name.
        Using w As New UPLib.UnBinaryWriter(New IO.FileStream(IO.Path.Combine(rootDir, Obj.ObjectNameStr & ".psk"), IO.FileMode.Create))
            ' Every chunk starts with a 20-byte name, a zero flags field, the byte size of one
            ' record and the record count. A header-only chunk has size and count set to 0.
            w.WriteFixedString("ACTRHEAD", 20)
            w.WriteInt32(0)
            w.WriteInt32(0)
            w.WriteInt32(0)

            w.WriteFixedString("PNTS0000", 20)
            w.WriteInt32(0)
            ' Each record is 12 bytes, three singles per point.
            w.WriteInt32(12)
            w.WriteInt32(Points.Count)
            For Each v As UPLib.Vector In Points
                w.WriteVector(v)
            Next

            w.WriteFixedString("VTXW0000", 20)
            w.WriteInt32(0)
            ' Each record is 16 bytes: a point index, U, V, and a zero word for padding.
            w.WriteInt32(16)
            w.WriteInt32(Wedges.Count)
            For Each vtx As MeshWedge In Wedges
                w.WriteUInt32(vtx.iVertex)
                ' Byte UVs are mapped to 0..1 and V is flipped; for example, U=128 gives 0.5, and
                ' V=64 gives 1 - 0.25 = 0.75.
                w.WriteSingle(vtx.TexUV.U / 256)
                w.WriteSingle(1 - vtx.TexUV.V / 256)
                w.WriteUInt32(0) 'Added for alignment
            Next

            w.WriteFixedString("FACE0000", 20)
            w.WriteInt32(0)
            ' Each record is 12 bytes: three 16-bit wedge indices, two one-byte fields and a zero
            ' int.
            w.WriteInt32(12)
            w.WriteInt32(Faces.Count)
            For Each Face As MeshFace In Faces
                w.WriteUInt16(Face.iWedge0)
                w.WriteUInt16(Face.iWedge1)
                w.WriteUInt16(Face.iWedge2)
                ' CByte throws an OverflowException for material indices above 255.
                w.WriteByte(CByte(Face.MaterialIndex))
                w.WriteByte(0)
                w.WriteInt32(0)
            Next

            w.WriteFixedString("MATT0000", 20)
            w.WriteInt32(0)
            ' Each record is 88 bytes: a 64-byte name plus six 4-byte fields.
            w.WriteInt32(88)
            w.WriteInt32(Materials.Count)
            For j As Integer = 0 To Materials.Count - 1
                ' Materials have no stored names, so each one is called Material0, Material1 and
                ' so on by position.
                w.WriteFixedString("Material" & j, 64)
                w.WriteInt32(Materials(j).TextureIndex)
                w.WriteUInt32(Materials(j).PolyFlags)
                w.WriteInt32(0)
                w.WriteUInt32(0)
                w.WriteUInt32(0)
                w.WriteUInt32(0)
            Next

            w.WriteFixedString("REFSKELT", 20)
            w.WriteInt32(0)
            ' Each record is 120 bytes: a 64-byte name, flags, child count, parent, a four-float
            ' orientation, a position and four floats.
            w.WriteInt32(120)
            w.WriteInt32(RefSkeleton.Count)
            For Each b As MeshBone In RefSkeleton
                w.WriteFixedString(Obj.Pkg.GetName(b.Name), 64)
                w.WriteUInt32(b.Flags)
                w.WriteInt32(b.NumChildern)
                w.WriteInt32(b.ParentIndex)
                w.WriteSingle(b.BonePos.Orientation.X)
                w.WriteSingle(b.BonePos.Orientation.Y)
                w.WriteSingle(b.BonePos.Orientation.Z)
                w.WriteSingle(b.BonePos.Orientation.W)
                w.WriteVector(b.BonePos.Position)
                w.WriteSingle(b.BonePos.Length)
                w.WriteSingle(b.BonePos.XSize)
                w.WriteSingle(b.BonePos.YSize)
                w.WriteSingle(b.BonePos.ZSize)
            Next

            w.WriteFixedString("RAWWEIGHTS", 20)
            w.WriteInt32(0)
            ' Each record is 12 bytes: weight, point index and bone index.
            w.WriteInt32(12)
            Dim TotalNumWeights As Integer
            ' The record count is the sum of every bone's Number, matching the loop below that
            ' writes one record per slice element.
            For Each wbi As VBoneInfIndex In BoneWeightIdx
                TotalNumWeights += wbi.Number
            Next
            w.WriteInt32(TotalNumWeights)
            For i As Integer = 0 To BoneWeightIdx.Count - 1
                Dim wbi As VBoneInfIndex = BoneWeightIdx(i)
                For j As Integer = wbi.WeightIndex To (wbi.WeightIndex + wbi.Number - 1)
                    ' Turns a 16-bit weight into a fraction; 32768 gives about 0.5.
                    w.WriteSingle(BoneWeights(j).BoneWeight / UInt16.MaxValue)
                    w.WriteInt32(BoneWeights(j).PointIndex)
                    ' The bone index is the position in BoneWeightIdx, which the constructor ties
                    ' one-to-one to RefSkeleton.
                    w.WriteInt32(i)
                Next
            Next
        End Using

        Form1.SetStatus("Saving animations...")
        If Not Anims Is Nothing Then
            Dim fnAnims As String = IO.Path.Combine(rootDir, Obj.Pkg.ExportTable(DefaultAnimation - 1).ObjectNameStr & ".psa")
            ' An existing .psa is left untouched, so a second mesh that shares the same animation
            ' export does not rewrite it.
            If Not IO.File.Exists(fnAnims) Then
                Using w As New UPLib.UnBinaryWriter(New IO.FileStream(fnAnims, IO.FileMode.Create))
                    w.WriteFixedString("ANIMHEAD", 20)
                    w.WriteInt32(0)
                    w.WriteInt32(0)
                    w.WriteInt32(0)

                    w.WriteFixedString("BONENAMES", 20)
                    w.WriteInt32(0)
                    ' Records use the same 120-byte layout as the mesh bones. The last four fields
                    ' are written as zero ints.
                    w.WriteInt32(120)
                    w.WriteInt32(Anims.RefBones.Count)
                    For Each b As NamedBone In Anims.RefBones
                        ' Bones are matched by name index. Flags and parent come from the
                        ' animation's bone, while child count and rest pose come from the mesh
                        ' bone.
                        Dim meshBone As MeshBone = RefSkeleton.Find(Function(x As MeshBone) x.Name = b.Name)
                        w.WriteFixedString(Obj.Pkg.GetName(b.Name), 64)
                        w.WriteUInt32(b.Flags)
                        w.WriteInt32(meshBone.NumChildern)
                        w.WriteInt32(b.ParentIndex)
                        w.WriteSingle(meshBone.BonePos.Orientation.X)
                        w.WriteSingle(meshBone.BonePos.Orientation.Y)
                        w.WriteSingle(meshBone.BonePos.Orientation.Z)
                        w.WriteSingle(meshBone.BonePos.Orientation.W)
                        w.WriteVector(meshBone.BonePos.Position)
                        w.WriteInt32(0)
                        w.WriteInt32(0)
                        w.WriteInt32(0)
                        w.WriteInt32(0)
                    Next

                    Dim StartSeq As Integer = 0
                    ' When the option is checked and the first sequence is named Base, that
                    ' sequence is left out of both ANIMINFO and ANIMKEYS.
                    If Form1.cbNoBaseAnim.Checked And Utils.StrEq(Obj.Pkg.GetName(Anims.AnimSeqs(0).Name), "Base") Then StartSeq = 1

                    w.WriteFixedString("ANIMINFO", 20)
                    w.WriteInt32(0)
                    ' Each record is 168 bytes: two 64-byte names plus ten 4-byte fields.
                    w.WriteInt32(168)
                    w.WriteInt32(Anims.AnimSeqs.Count - StartSeq)
                    Dim CumulativeFrameCount As Integer
                    For i As Integer = StartSeq To Anims.AnimSeqs.Count - 1
                        Dim Seq As MeshAnimSeq = Anims.AnimSeqs(i)
                        Dim Mov As MotionChunk = Anims.Moves(i)

                        w.WriteFixedString(Obj.Pkg.GetName(Seq.Name), 64)
                        w.WriteFixedString(Obj.Pkg.GetName(Seq.Group), 64)
                        w.WriteInt32(Mov.BoneIndices.Count)
                        ' A motion chunk either lists no bone indices or lists one per animation
                        ' bone.
                        Utils.Assert(Mov.BoneIndices.Count = 0 Or Mov.BoneIndices.Count = Anims.RefBones.Count)
                        w.WriteInt32(0)
                        w.WriteInt32(0)
                        w.WriteInt32(1)
                        w.WriteSingle(0)
                        w.WriteSingle(Mov.TrackTime)
                        w.WriteSingle(Seq.Rate)
                        w.WriteInt32(Mov.StartBone)
                        ' Each sequence records where its keys start in the shared frame list;
                        ' sequences with 10 and 20 frames start at 0 and 10, for 30 frames in
                        ' total.
                        w.WriteInt32(CumulativeFrameCount)
                        w.WriteInt32(Seq.NumFrames)
                        CumulativeFrameCount += Seq.NumFrames
                    Next

                    Dim TotalFrameCount As Integer = CumulativeFrameCount

                    w.WriteFixedString("ANIMKEYS", 20)
                    w.WriteInt32(0)
                    w.WriteInt32(32)
                    ' There is one 32-byte key per frame per bone: a position, a four-float
                    ' quaternion and a time.
                    w.WriteInt32(TotalFrameCount * Anims.RefBones.Count)
                    For i As Integer = StartSeq To Anims.AnimSeqs.Count - 1
                        Dim Seq As MeshAnimSeq = Anims.AnimSeqs(i)
                        Dim Mov As MotionChunk = Anims.Moves(i)
                        Dim AnimTracks As New List(Of AnalogTrack)
                        ' Each track is passed through Interpolate with the sequence's frame
                        ' count, so that keys can be read by frame index j below.
                        For Each at As AnalogTrack In Mov.AnimTracks
                            AnimTracks.Add(at.Interpolate(Seq.NumFrames))
                        Next

                        ' Keys are written frame by frame, with all tracks of one frame together.
                        ' This order matches the frame offsets recorded in ANIMINFO.
                        For j As Integer = 0 To Seq.NumFrames - 1
                            For Each at As AnalogTrack In AnimTracks
                                w.WriteVector(at.GetKeyPos(j))
                                w.WriteSingle(at.GetKeyQuat(j).X)
                                w.WriteSingle(at.GetKeyQuat(j).Y)
                                w.WriteSingle(at.GetKeyQuat(j).Z)
                                w.WriteSingle(at.GetKeyQuat(j).W)
                                w.WriteSingle(at.KeyTime(j))
                            Next
                        Next
                    Next
                End Using
            End If
        End If
    End Sub
End Class
