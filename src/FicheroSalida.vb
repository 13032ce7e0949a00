' Data contract with three members, which DataContractSerializer writes in the order Nombre,
' RutaZip, Tipo.
Imports System.Runtime.Serialization

<DataContract> Public Class FicheroSalida

    <DataMember(Order:=0)>
    Public Property Nombre As String

    <DataMember(Order:=1)>
    Public Property RutaZip As String

    <DataMember(Order:=2)>
    Public Property Tipo As EnumDataExtractor.TipoFichero

End Class
