' Thin generic wrappers that forward to the MessagePack library's serializer with its default
' options, converting values to and from byte arrays.
Imports MessagePack

Namespace Core.Serialization

    Public Module MsgPackSerializer

        Public Function [Serialize](Of T)(value As T) As Byte()
            Return MessagePack.MessagePackSerializer.[Serialize](Of T)(value)
        End Function

        Public Function Deserialize(Of T)(data As Byte()) As T
            Return MessagePack.MessagePackSerializer.Deserialize(Of T)(data)
        End Function
    End Module
End Namespace
