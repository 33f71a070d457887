Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary

Namespace ZipDbClass

    ''' <summary>
    ''' Turns the bytes the head office's servers send back into objects: an object serialized with
    ''' the framework's BinaryFormatter, or a DataSet serialized that way and then GZip-compressed.
    ''' </summary>
    Public Module DSClass

        Public Function UnZipDataSet(ByVal bData As Byte()) As DataSet
            If bData Is Nothing OrElse bData.Length = 0 Then Return Nothing
            Using oZip As New GZipStream(New MemoryStream(bData), CompressionMode.Decompress)
                Return CType(New BinaryFormatter().Deserialize(oZip), DataSet)
            End Using
        End Function

        Public Function BytesToObject_NoZip(ByVal bData As Byte()) As Object
            If bData Is Nothing OrElse bData.Length = 0 Then Return Nothing
            Return New BinaryFormatter().Deserialize(New MemoryStream(bData))
        End Function

    End Module

End Namespace
