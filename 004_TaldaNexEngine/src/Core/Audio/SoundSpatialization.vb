Imports System.Numerics

Namespace Core.Audio
''' <summary> Stereo pan and distance gain for a sound heard by the listener. </summary>
Public Module SoundSpatialization
    ''' <summary> Left and right levels are 1 for a sound straight ahead or behind and fall to 0 on
    ''' the side away from it. The gain is 1 within near, fading linearly to 0 at far. </summary>
    Public Function Calculate(position As Vector3, listener As Vector3, yawDegrees As Single, near As Single, far As Single) As (Left As Single, Right As Single, Gain As Single)
        Dim offset = position - listener, distance = offset.Length()
        Dim gain = If(distance <= near, 1.0F, If(distance >= far, 0.0F, 1.0F - (distance - near) / (far - near)))
        ' Yaw 0 faces +Z and yaw 90 faces +X (GridPlayerController), so the listener's right
        ' is (-cos, sin) on X/Z. Height is left out of the pan.
        Dim radians = yawDegrees * MathF.PI / 180.0F, flat = New Vector2(offset.X, offset.Z)
        Dim pan = If(flat.LengthSquared() < 0.000001F, 0.0F, Vector2.Dot(Vector2.Normalize(flat), New Vector2(-MathF.Cos(radians), MathF.Sin(radians))))
        Return (Math.Min(1.0F, 1.0F - pan), Math.Min(1.0F, 1.0F + pan), gain)
    End Function
End Module
End Namespace
