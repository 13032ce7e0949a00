Imports System.Runtime.Serialization

''' <summary>
''' Ficheros starts as Nothing, so create the list before adding files. The Order values fix the
''' serialized element order, so changing them changes the contract.
''' </summary>
<DataContract()>
Public Class RespuestaSalida
    <DataMember(Order:=0)>
    Public Property CodResp As String

    <DataMember(Order:=1)>
    Public Property DescripResp As String

    'Puesto que se utiliza la variable general tipo Clave con la cadena desde que se invoca el proceso, se debe de restaurar en cada ciclo
    'En caso de los procesos longitudinales, es el Id del laboratorio y es necesario actualizarla en cada uno de los ficheros a devolver
    <DataMember(Order:=2)>
    Public Property Clave As String

    'NOTAS =>
    'El idProducto viene determinado en el momento de la ejecución del servicio
    'Los ficheros a devolver se agregan a la lista una a uno o por grupos en caso de que se desee devolver contenido de varios ficheros al tiempo
    <DataMember(Order:=3)>
    Public Property Ficheros As List(Of FicheroSalida)
End Class
