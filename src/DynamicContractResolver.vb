' Narrows Json.NET serialization of the export detail classes to a caller-chosen set of property
' names. CreateProperties filters each contract: header detail types keep lineasItem plus the
' visible names, line types keep only the visible names, and other types keep all their
' non-ignored properties.
Imports Newtonsoft
Imports Newtonsoft.Json.Serialization

Public Class DynamicContractResolver
    Inherits DefaultContractResolver
    Private ReadOnly _visibleProps As List(Of String)

    Public Sub New(visibleProps As List(Of String))
        MyBase.New()
        _visibleProps = visibleProps
    End Sub

    Protected Overrides Function CreateProperties(type As Type, memberSerialization As Newtonsoft.Json.MemberSerialization) As System.Collections.Generic.IList(Of Newtonsoft.Json.Serialization.JsonProperty)
        ' Properties the base resolver marked as ignored, such as those with JsonIgnore, are
        ' dropped first for every type.
        Dim properties = MyBase.CreateProperties(type, memberSerialization).Where(Function(x) x.Ignored = False).ToList

        Select Case type
            Case GetType(FicheroVentasDetalleCabecera), _
                 GetType(FicheroComprasDetalleCabecera), _
                 GetType(FicheroBolsasDetalleCabecera), _
                 GetType(FicheroPedidosDetalleCabecera), _
                 GetType(FicheroCarterasDetalleCabecera), _
                 GetType(FicheroTransmisionesDetalleCabecera)
                ' lineasItem always survives, so the nested lines are still written and are then
                ' filtered again by the line case below.
                properties = properties.Where(Function(p) p.PropertyName.Equals("lineasItem") OrElse _visibleProps.Contains(p.PropertyName)).ToList()
            Case GetType(FicheroVentasDetalleLineas), _
                 GetType(FicheroComprasDetalleLineas), _
                 GetType(FicheroStockLineas), _
                 GetType(FicheroBolsasDetalleLineas), _
                 GetType(FicheroPedidosDetalleLineas), _
                 GetType(FicheroCarterasDetalleLineas), _
                 GetType(FicheroEncargosLineas), _
                 GetType(FicheroClientesLineas), _
                 GetType(FicheroTransmisionesDetalleLineas), _
                 GetType(FicheroPromocionesLineas)
                ' Only listed names remain, so with an empty list each line serializes as an empty
                ' object.
                properties = properties.Where(Function(p) _visibleProps.Contains(p.PropertyName)).ToList()
        End Select

        Return properties
    End Function
End Class
