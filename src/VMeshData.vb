''' <summary>
''' Plain value types for mesh geometry: bone influences, faces, materials, bones with their joint
''' pose, wedges with byte or float UVs, and a coordinate frame made of an origin and three axes.
''' </summary>
Public Structure VBoneInfIndex
    Public WeightIndex As UInt16
    Public Number As UInt16
    Public DetailA, DetailB As UInt16
End Structure

Public Structure VBoneInfluence
    Public PointIndex, BoneWeight As UInt16
End Structure

''' <summary>
''' Face corners are 16-bit wedge indexes, so a face can only reference wedges numbered 0 to 65535.
''' </summary>
Public Structure MeshFace
    Public iWedge0, iWedge1, iWedge2 As UInt16
    Public MaterialIndex As UInt16
End Structure

Public Structure MeshMaterial
    Public PolyFlags As UInteger
    Public TextureIndex As Integer
End Structure

Public Structure MeshBone
    Public Name As Integer
    Public Flags As UInteger
    Public BonePos As VJointPos
    Public NumChildern As Integer
    Public ParentIndex As Integer
End Structure

''' <summary>
''' Each coordinate is a single byte from 0 to 255; MeshFloatUV carries the same pair as Singles.
''' </summary>
Public Structure MeshUV
    Public U, V As Byte
End Structure

Public Structure MeshFloatUV
    Public U, V As Single
End Structure

Public Structure MeshWedge
    Public iVertex As UInt16
    Public TexUV As MeshUV
End Structure

''' <summary>
''' Differs from MeshWedge by adding a 16-bit Flags field and storing UV as floats.
''' </summary>
Public Structure MeshExtWedge
    Public iVertex As UInt16
    Public Flags As UInt16
    Public TexUV As MeshFloatUV
End Structure

Public Structure Coords
    Public Origin As UPLib.Vector
    Public XAxis As UPLib.Vector
    Public YAxis As UPLib.Vector
    Public ZAxis As UPLib.Vector
End Structure
