Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Namespace IO
    ''' <summary>
    ''' Shared-only helper that turns any object into XML and back with XmlSerializer; the private
    ''' constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class Serializer
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A new XmlSerializer for T is built on every call, and every overload funnels into it, so
        ''' T decides the root element and which public members are written or read.
        ''' </summary>
        Private Shared Function getSerializer(Of T)() As XmlSerializer
            Return New XmlSerializer(GetType(T))
        End Function

        Public Shared Sub Save(Of T)(ByVal o As T, ByVal fileName As String)
            ' FileMode.Create replaces an existing file or makes a new one, and Using closes the
            ' file even when serialization throws.
            Using f As FileStream = File.Open(fileName, FileMode.Create)
                Save(o, f)
            End Using
        End Sub

        Public Shared Sub Save(Of T)(ByVal o As T, ByVal stream As Stream)
            getSerializer(Of T)().Serialize(stream, o)
        End Sub

        Public Shared Function Save(Of T)(ByVal o As T) As Byte()
            Using ms As MemoryStream = New MemoryStream
                Save(o, ms)
                ' ToArray copies only the bytes actually written, not the stream's spare capacity.
                Return ms.ToArray
            End Using
        End Function

        Public Shared Function Save(Of T)(ByVal o As T, ByVal encoding As Encoding) As String
            ' The text is decoded with the caller's encoding, while the string overload of Load
            ' always re-encodes with ASCII, so a round trip through strings keeps only what ASCII
            ' can hold.
            Return encoding.GetString(Save(o))
        End Function
        Public Shared Function Load(Of T)(ByVal stream As Stream) As T
            Return CType(getSerializer(Of T).Deserialize(stream), T)
        End Function

        Public Shared Function Load(Of T)(ByVal file As FileInfo) As T
            ' FileMode.Open throws if the file is missing; the handle is closed once
            ' deserialization returns or fails.
            Using s As FileStream = file.Open(FileMode.Open)
                Return Load(Of T)(s)
            End Using
        End Function

        Public Shared Function Load(Of T)(ByVal data As Byte()) As T
            Using s As MemoryStream = New MemoryStream(data)
                Return Load(Of T)(s)
            End Using
        End Function

        Public Shared Function Load(Of T)(ByVal data As String) As T
            Return Load(Of T)(Encoding.ASCII.GetBytes(data))
        End Function
    End Class
End Namespace
