''' <summary>
''' Plain value types for skeleton data: a bone record that MeshAnimation reads from the stream, a
''' four-component rotation, and a joint pose that pairs a Quat orientation with a position, a
''' length and three size values.
''' </summary>
Public Structure NamedBone
    Public Name As Integer
    Public Flags As UInteger
    Public ParentIndex As Integer
End Structure


Public Structure Quat
    Public X As Single
    Public Y As Single
    Public Z As Single
    Public W As Single
End Structure


Public Structure VJointPos
    Public Orientation As Quat
    Public Position As UPLib.Vector
    Public Length As Single
    Public XSize As Single
    Public YSize As Single
    Public ZSize As Single
End Structure
