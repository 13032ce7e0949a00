''' <summary>
''' Keeps a fixed table of display names, each keyed by a numeric Id and a category (excluded or
''' included), and returns the name for a given Id and category pair. The constructor fills the
''' table once. GetNombre only reads it. Ids repeat across the two categories (1–10 excluded, 1–7
''' included), so a lookup must match both fields. A miss returns an empty string, and so does any
''' exception, which is logged first.
''' </summary>
Public Class AplicaPunto
    Private _listDatos As List(Of Datos)
    Public Sub New()
        _listDatos = New List(Of Datos)

        ' Ids start again at 1 for each category, so an Id alone is ambiguous.
        _listDatos.Add(New Datos With {.Id = 1, .Nombre = "Excluido Oferta SNS", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 2, .Nombre = "Excluido Oferta R.D 1663/1998", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 3, .Nombre = "Excluido S.S. con Excepciones", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 4, .Nombre = "Canarias: Excluido SCS", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 5, .Nombre = "Excluido Oferta CatSalut", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 6, .Nombre = "No dispensable según SERGAS", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 7, .Nombre = "Excluido Oferta Cupón Precinto", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 8, .Nombre = "Dietéticos Excluidos Oferta", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 9, .Nombre = "No dispensable.Sust. obligatoria Cast.León", .Tipo = eTipoCaracteristica.ExcluidoSS})
        _listDatos.Add(New Datos With {.Id = 10, .Nombre = "Excluido Of. Res. 2 Agosto 2012", .Tipo = eTipoCaracteristica.ExcluidoSS})

        ' Example: Id 4 gives "Canarias: Excluido SCS" under ExcluidoSS but "Incluido Oferta
        ' CatSalut" under IncluidoSS.
        _listDatos.Add(New Datos With {.Id = 1, .Nombre = "Incluido en la Oferta del SNS", .Tipo = eTipoCaracteristica.IncluidoSS})
        _listDatos.Add(New Datos With {.Id = 2, .Nombre = "Canarias: Incluido SCS", .Tipo = eTipoCaracteristica.IncluidoSS})
        _listDatos.Add(New Datos With {.Id = 3, .Nombre = "Financiado Junta de Andalucia", .Tipo = eTipoCaracteristica.IncluidoSS})
        _listDatos.Add(New Datos With {.Id = 4, .Nombre = "Incluido Oferta CatSalut", .Tipo = eTipoCaracteristica.IncluidoSS})
        _listDatos.Add(New Datos With {.Id = 5, .Nombre = "Incluido Sistema Navarro Salud", .Tipo = eTipoCaracteristica.IncluidoSS})
        _listDatos.Add(New Datos With {.Id = 6, .Nombre = "Medicamento en Catálogo Prior.", .Tipo = eTipoCaracteristica.IncluidoSS})
        _listDatos.Add(New Datos With {.Id = 7, .Nombre = "Prestación ayuda a dejar de fumar", .Tipo = eTipoCaracteristica.IncluidoSS})

    End Sub
    Public Function GetNombre(ByVal value As Integer, Tipo As eTipoCaracteristica) As String
        ' This stays the result when nothing matches, e.g. Id 11, or Id 8 with IncluidoSS.
        GetNombre = String.Empty
        Try
            ' The Any check keeps FirstOrDefault from yielding Nothing, whose .Nombre would throw;
            ' if duplicates existed, the first one added would win.
            If _listDatos.Any(Function(x) x.Id = value AndAlso x.Tipo = Tipo) Then
                GetNombre = _listDatos.Where(Function(x) x.Id = value AndAlso x.Tipo = Tipo).FirstOrDefault.Nombre
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
    End Function

    Public Enum eTipoCaracteristica
        ExcluidoSS
        IncluidoSS
    End Enum

    Public Class Datos
        Public Property Id As Integer
        Public Property Nombre As String
        Public Property Tipo As eTipoCaracteristica
    End Class

End Class
