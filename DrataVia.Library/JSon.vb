' Wraps DataContractJsonSerializer behind a small ISerializer interface that pairs a content type
' with stream-based calls. Serialize writes into a new MemoryStream rewound to the start.
' Deserialize rewinds its input before reading, so one call's output can feed the other.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Json

Public Class JSon

    Public Interface ISerializer
        ReadOnly Property ContentType As String
        Function Serialize(graph As Object) As Stream
        Function Deserialize(Of T As Class)(stream As Stream) As T

    End Interface

    Public Class JsonContractSerializer : Implements ISerializer

        Public ReadOnly Property ContentType As String Implements ISerializer.ContentType
            Get
                Return "application/json"
            End Get
        End Property

        Public Function Deserialize(Of T As Class)(stream As Stream) As T Implements ISerializer.Deserialize
            Dim resp As T = Nothing
            ' A Nothing or zero-length stream gives Nothing; the stream must be seekable, since
            ' Length and Position are used.
            If Not stream Is Nothing AndAlso stream.Length > 0 Then
                Dim js = New DataContractJsonSerializer(GetType(T))
                stream.Position = 0
                resp = CType(js.ReadObject(stream), T)

            End If

            Return resp

        End Function

        Public Function Serialize(baseObject As [Object]) As Stream Implements ISerializer.Serialize
            Dim resp As New MemoryStream()
            If Not baseObject Is Nothing Then
                ' The runtime type drives the contract, so a derived object is written with its
                ' own members; Nothing gives an empty stream.
                Dim rs = New DataContractJsonSerializer(baseObject.[GetType]())
                rs.WriteObject(resp, baseObject)

            End If
            resp.Position = 0
            Return resp

        End Function
    End Class
End Class
