Imports System
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Class Serializer

    ''' <summary>
    ''' One formatter instance is shared by both methods and every caller.
    ''' </summary>
    Shared ReadOnly _bin As New BinaryFormatter()

    Public Shared Sub Serialize(ByVal pathOrFileName As String, ByVal objToSerialise As Object)
        ' FileMode.Create replaces any existing file, so it holds only this object's bytes.
        Using stream As Stream = File.Open(pathOrFileName, FileMode.Create)
            Try
                _bin.Serialize(stream, objToSerialise)
            Catch e As SerializationException
                Console.WriteLine("Failed to serialize. Reason: " & e.Message)

                ' Rethrows the original exception after logging; Using still closes the stream.
                Throw
            End Try
        End Using
    End Sub

    Public Shared Function Deserialize(Of T)(ByVal pathOrFileName As String) As T
        ' The file must already exist, or File.Open throws before the Try, without logging.
        Using stream As Stream = File.Open(pathOrFileName, FileMode.Open)
            Try
                ' A stored object that isn't a T raises an uncaught InvalidCastException.
                Return CType(_bin.Deserialize(stream), T)
            Catch e As SerializationException
                Console.WriteLine("Failed to deserialize. Reason: " + e.Message)

                Throw
            End Try
        End Using
    End Function
End Class
