' Data contract carrying two address strings, both serialized as members.
Imports System.Runtime.Serialization

<DataContract()>
Public Class ResultBlobContainerSas

    <DataMember()>
    Public Property BaseAddress As String
    <DataMember()>
    Public Property FullAddress As String
End Class
