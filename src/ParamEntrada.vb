Imports System.Runtime.Serialization

''' <summary>
''' The Order values fix the element order in the serialized request.
''' </summary>
<DataContract()>
Public Class ParamEntrada
    <DataMember(Order:=0)>
    Public Property IdProducto As String

    <DataMember(Order:=1)>
    Public Property IdLlamada As String

    ''' <summary>
    ''' Callers may omit Filtros, and it then stays Nothing.
    ''' </summary>
    <DataMember(Order:=2, IsRequired:=False)>
    Public Property Filtros As String

    'En alguna ocasión puede ser necesario incluir parámetros adicionales para las funciones de negocio tipo Agenda
    'En esta clase se pueden incluir la variables necesarias, pudiendo estar inicializadas con los valores por defecto en caso de que no se envíen en los parámetros de entrada
End Class
