' Holds an LOD mesh's data on top of what Mesh inherits: face, wedge, material and collapse lists,
' plus LOD tuning values. It declares no methods, and every list field starts empty, so callers
' fill the public fields directly.
Imports UPLib.ResExporters
Public Class LodMesh
    Inherits Mesh
    Public CollapsePointThus As New List(Of UInt16)
    Public FaceLevel As New List(Of UInt16)
    Public Faces As New List(Of MeshFace)
    Public CollapseWedgeThus As New List(Of UInt16)
    Public Wedges As New List(Of MeshWedge)
    Public Materials As New List(Of MeshMaterial)
    Public SpecialFaces As New List(Of MeshFace)
    Public ModelVerts As Integer
    Public SpecialVerts As Integer
    Public MeshScaleMax As Single
    Public LODHysteresis As Single
    Public LODStrength As Single
    Public LODMinVerts As Integer
    Public LODMorph As Single
    Public LODZDisplace As Single
    Public RemapAnimVerts As New List(Of UInt16)
    Public OldFrameVerts As Integer
End Class
