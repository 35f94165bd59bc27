''' <summary>
''' Parses one exported animation object into three lists, read in order: reference bones, motion
''' chunks holding keyframe tracks, and named sequences with notifies. The constructor reads
''' straight through the serialized data after its property block. It asserts counts, name-table
''' indexes and float values as it goes, and it throws if the final position differs from the data
''' size. ReadAnalogTrack decodes each track's rotation, position and time keys. AnalogTrack can
''' then resample a track to an even frame count, blending positions linearly and rotations by
''' normalized linear blending.
''' </summary>
Public Class MeshAnimation
    ''' <summary>
    ''' The three lists start empty and are filled only by the constructor, in the order they are
    ''' declared.
    ''' </summary>
    Public RefBones As New Generic.List(Of NamedBone)
    Public Moves As New Generic.List(Of MotionChunk)
    Public AnimSeqs As New Generic.List(Of MeshAnimSeq)

    Sub New(ByVal obj As UPLib.PackageClasses.ExportTableItem)
        Form1.SetStatus("Parsing animations...")
        Dim r As UPLib.UnBinaryReader = obj.Data.R
        Dim num, i, j As Integer
        ' Reset so the property block is read from the start of the export's data; every later
        ' read depends on the one before, since values carry no tags.
        obj.Data.Position = 0
        r.ReadProperties()

        ' Bone and sequence Name values are indexes into the package name table and are checked
        ' against its count.
        num = r.ReadCompact
        UPLib.Utils.Assert(num >= 0, "")
        For i = 0 To num - 1
            Dim nb As NamedBone
            nb.Name = r.ReadCompact
            nb.Flags = r.ReadUInt32
            nb.ParentIndex = r.ReadInt32
            RefBones.Add(nb)
            UPLib.Utils.Assert(nb.Name >= 0 And nb.Name < obj.Pkg.NameTable.Count, "")
        Next

        num = r.ReadCompact
        UPLib.Utils.Assert(num >= 0, "")
        For i = 0 To num - 1
            Dim m As New MotionChunk
            m.RootSpeed3D = r.ReadVector
            m.TrackTime = r.ReadSingle
            UPLib.Utils.Assert(Not m.RootSpeed3D.IsWeird, "")
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(m.TrackTime), "")
            ' StartBone must be 0 and each bone index must equal its position (0, 1, 2, ...), so a
            ' chunk is expected to list bones from the first one in order.
            m.StartBone = r.ReadInt32
            UPLib.Utils.Assert(m.StartBone = 0, "")
            m.Flags = r.ReadUInt32

            Dim count As Integer = r.ReadCompact
            UPLib.Utils.Assert(count >= 0, "")
            For j = 0 To count - 1
                m.BoneIndices.Add(r.ReadInt32)
                UPLib.Utils.Assert(m.BoneIndices(j) = j, "")
            Next

            Dim trackCount As Integer = r.ReadCompact
            UPLib.Utils.Assert(trackCount >= 0, "")
            For j = 0 To trackCount - 1
                Dim track As AnalogTrack = ReadAnalogTrack(r)
                m.AnimTracks.Add(track)
                ' The final key time of each bone track must fall strictly before the chunk's
                ' TrackTime.
                UPLib.Utils.Assert(track.KeyTime(track.KeyTime.Count - 1) < m.TrackTime, "")
            Next
            ' The root track uses the same layout as the bone tracks but is expected to carry no
            ' time keys.
            m.RootTrack = ReadAnalogTrack(r)
            UPLib.Utils.Assert(m.RootTrack.KeyTime.Count = 0, "")

            Me.Moves.Add(m)
        Next

        num = r.ReadCompact
        UPLib.Utils.Assert(num >= 0, "")
        ' There must be exactly one sequence per motion chunk read above.
        UPLib.Utils.Assert(num = Moves.Count, "")
        For i = 0 To num - 1
            Dim seq As New MeshAnimSeq
            seq.Name = r.ReadCompact
            UPLib.Utils.Assert(seq.Name >= 0 And seq.Name < obj.Pkg.NameTable.Count, "")
            seq.Group = r.ReadCompact
            UPLib.Utils.Assert(seq.Group >= 0 And seq.Group < obj.Pkg.NameTable.Count, "")
            seq.BaseName = r.ReadCompact
            UPLib.Utils.Assert(seq.BaseName >= 0 And seq.BaseName < obj.Pkg.NameTable.Count, "")
            seq.BaseNamePlus = r.ReadCompact
            UPLib.Utils.Assert(seq.BaseNamePlus >= 0 And seq.BaseNamePlus < obj.Pkg.NameTable.Count, "")
            seq.Number = r.ReadCompact
            UPLib.Utils.Assert(seq.Number >= 0 And seq.Number < obj.Pkg.NameTable.Count, "")
            seq.Suffix = r.ReadCompact
            UPLib.Utils.Assert(seq.Suffix >= 0 And seq.Suffix < obj.Pkg.NameTable.Count, "")
            ' Misc is kept without a range check; the Int32 after it must be zero and is not
            ' stored.
            seq.Misc = r.ReadCompact
            UPLib.Utils.Assert(r.ReadInt32 = 0, "")
            seq.NumFrames = r.ReadInt32
            UPLib.Utils.Assert(seq.NumFrames >= 0 And seq.NumFrames < 999999, "")
            Dim count As Integer = r.ReadCompact
            UPLib.Utils.Assert(count >= 0, "")
            For j = 0 To count - 1
                Dim n As MeshAnimNotify
                n.Time = r.ReadSingle
                UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(n.Time), "")
                n.Func = r.ReadCompact
                UPLib.Utils.Assert(n.Func >= 0 And n.Func < obj.Pkg.NameTable.Count, "")
                seq.Notifys.Add(n)
            Next
            seq.Rate = r.ReadSingle
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(seq.Rate), "")
            Me.AnimSeqs.Add(seq)
        Next

        ' Any difference between where reading stopped and the data size is treated as a layout
        ' mismatch.
        If obj.Data.Position <> obj.Data.Size Then Throw New Exception("Serial size mismatch")
    End Sub

    ''' <summary>
    ''' Reads Flags and then three count-prefixed lists in fixed order: rotations as X, Y, Z, W
    ''' Singles, then position vectors, then key times. The three counts are independent, so a track
    ''' may hold one rotation key alongside many time keys.
    ''' </summary>
    Private Shared Function ReadAnalogTrack(ByVal r As UPLib.UnBinaryReader) As AnalogTrack
        Dim t As New AnalogTrack
        t.Flags = r.ReadUInt32

        Dim count As Integer = r.ReadCompact
        UPLib.Utils.Assert(count >= 0, "")
        For i As Integer = 0 To count - 1
            Dim q As Quat
            q.X = r.ReadSingle
            q.Y = r.ReadSingle
            q.Z = r.ReadSingle
            q.W = r.ReadSingle
            t.KeyQuat.Add(q)
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(q.X), "")
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(q.Y), "")
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(q.Z), "")
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(q.W), "")
        Next

        count = r.ReadCompact
        UPLib.Utils.Assert(count >= 0, "")
        For i As Integer = 0 To count - 1
            t.KeyPos.Add(r.ReadVector)
            UPLib.Utils.Assert(Not t.KeyPos(i).IsWeird, "")
        Next

        count = r.ReadCompact
        UPLib.Utils.Assert(count >= 0, "")
        For i As Integer = 0 To count - 1
            t.KeyTime.Add(r.ReadSingle)
            UPLib.Utils.Assert(Not UPLib.Utils.IsNumWeird(t.KeyTime(i)), "")
        Next

        Return t
    End Function
End Class

''' <summary>
''' Filled by the MeshAnimation constructor; RootTrack stays Nothing until ReadAnalogTrack assigns
''' it.
''' </summary>
Public Class MotionChunk
    Public RootSpeed3D As UPLib.Vector
    Public TrackTime As Single
    Public StartBone As Integer
    Public Flags As UInteger
    Public BoneIndices As New Generic.List(Of Integer)
    Public AnimTracks As New Generic.List(Of AnalogTrack)
    Public RootTrack As AnalogTrack
End Class

Public Class AnalogTrack
    Public Flags As UInteger
    Public KeyQuat As New Generic.List(Of Quat)
    Public KeyPos As New Generic.List(Of UPLib.Vector)
    Public KeyTime As New Generic.List(Of Single)

    ''' <summary>
    ''' A track with exactly one position key returns that key for any num; otherwise num indexes
    ''' the list directly, so with 3 keys a num of 2 returns the last one.
    ''' </summary>
    Public Function GetKeyPos(ByVal num As Integer) As UPLib.Vector
        If KeyPos.Count = 1 Then
            Return KeyPos(0)
        Else
            Return KeyPos(num)
        End If
    End Function

    ''' <summary>
    ''' A track with a single rotation key holds that key for every frame.
    ''' </summary>
    Public Function GetKeyQuat(ByVal num As Integer) As Quat
        If KeyQuat.Count = 1 Then
            Return KeyQuat(0)
        Else
            Return KeyQuat(num)
        End If
    End Function

    ''' <summary>
    ''' Scans back from the second-to-last key time for the last one at or below time, then blends
    ''' linearly toward the next key. For example, with KeyTime {0, 0.5, 1} and time 0.25, i1 is 0,
    ''' scale is 0.5, and the result lies midway between KeyPos(0) and KeyPos(1).
    ''' </summary>
    Private Function GetInterpKeyPos(ByVal time As Single) As UPLib.Vector
        If KeyPos.Count = 1 Then
            Return KeyPos(0)
        End If
        ' Times at or past the last key clamp to the final position.
        If time >= KeyTime(KeyTime.Count - 1) Then
            Return Me.KeyPos(KeyPos.Count - 1)
        End If
        Dim i1 As Integer
        ' If time is below KeyTime(0), no key matches and i1 stays 0, so scale comes out negative
        ' and the result extrapolates back from the first segment.
        For i As Integer = KeyTime.Count - 2 To 0 Step -1
            If Me.KeyTime(i) <= time Then
                i1 = i
                Exit For
            End If
        Next
        Dim scale As Single = (time - KeyTime(i1)) / (KeyTime(i1 + 1) - KeyTime(i1))
        Dim r1, r2 As UPLib.Vector
        r1 = Me.KeyPos(i1)
        r2 = Me.KeyPos(i1 + 1)
        Return r1 + (r2 - r1) * scale
    End Function

    ''' <summary>
    ''' Uses the same key search as GetInterpKeyPos, blends each component linearly, then divides by
    ''' the 4D length so the result has unit length.
    ''' </summary>
    Private Function GetInterpKeyQuat(ByVal time As Single) As Quat
        If KeyQuat.Count = 1 Then
            Return KeyQuat(0)
        End If
        If time >= KeyTime(KeyTime.Count - 1) Then
            Return Me.KeyQuat(KeyQuat.Count - 1)
        End If
        Dim i1 As Integer
        For i As Integer = KeyTime.Count - 2 To 0 Step -1
            If Me.KeyTime(i) <= time Then
                i1 = i
                Exit For
            End If
        Next
        Dim scale As Single = (time - KeyTime(i1)) / (KeyTime(i1 + 1) - KeyTime(i1))
        Dim r1, r2 As Quat
        r1 = Me.KeyQuat(i1)
        r2 = Me.KeyQuat(i1 + 1)
        Dim r As Quat
        r.X = r1.X + (r2.X - r1.X) * scale
        r.Y = r1.Y + (r2.Y - r1.Y) * scale
        r.Z = r1.Z + (r2.Z - r1.Z) * scale
        r.W = r1.W + (r2.W - r1.W) * scale
        ' For example, blending (0,0,0,1) and (0,0,1,0) at scale 0.5 gives (0,0,0.5,0.5) with
        ' length about 0.7071, which normalizes to about (0,0,0.7071,0.7071).
        Dim mag As Double
        mag = Math.Sqrt(r.X ^ 2 + r.Y ^ 2 + r.Z ^ 2 + r.W ^ 2)
        r.X /= mag
        r.Y /= mag
        r.Z /= mag
        r.W /= mag
        Return r
    End Function

    ''' <summary>
    ''' Samples the track at evenly spaced times i / newFrameCount, so 4 frames use times 0, 0.25,
    ''' 0.5 and 0.75. Those times are compared directly with the source KeyTime values. The result
    ''' has one time, position and rotation key per frame.
    ''' </summary>
    Public Function Interpolate(ByVal newFrameCount As Integer) As AnalogTrack
        ' Resampling may keep or raise the key count but must not lower it.
        UPLib.Utils.Assert(newFrameCount >= Me.KeyTime.Count, "")
        If Me.KeyTime.Count = newFrameCount Then
            ' Equal counts return this same instance rather than a new track, so edits to the
            ' result change the original.
            Return Me
        Else
            Dim t As New AnalogTrack
            t.Flags = Me.Flags
            For i As Integer = 0 To newFrameCount - 1
                Dim time As Single = i / newFrameCount
                t.KeyTime.Add(time)
                t.KeyPos.Add(Me.GetInterpKeyPos(time))
                t.KeyQuat.Add(Me.GetInterpKeyQuat(time))
            Next

            Return t
        End If
    End Function

End Class

''' <summary>
''' Every integer field except Misc and NumFrames is a name-table index validated while reading.
''' </summary>
Public Class MeshAnimSeq
    Public Name As Integer
    Public Group As Integer
    Public BaseName As Integer
    Public NumFrames As Integer
    Public BaseNamePlus As Integer
    Public Suffix As Integer
    Public Number As Integer
    Public Misc As Integer
    Public Notifys As New Generic.List(Of MeshAnimNotify)
    Public Rate As Single
End Class

''' <summary>
''' Func is a name-table index checked at read time; Time is read as a Single.
''' </summary>
Public Structure MeshAnimNotify
    Public Time As Single
    Public Func As Integer
End Structure
