''' <summary>
''' Defines the bag export file: a FicheroBolsas root holding a header and a list of bag rows, each
''' of which carries its own list of line rows. The root reports its export type and a field
''' catalogue that maps numeric codes to a property name and type, and hides both from JSON; the
''' catalogue is built once, on first read. Bag rows and line rows are plain property holders whose
''' names match the catalogue entries, so a name-filtering resolver can choose which of them are
''' written.
''' </summary>
<Serializable()> _
Public Class FicheroBolsas
    Implements IFicheroExportacion

    ''' <summary>
    ''' Hidden from JSON, so the output carries data only; DynamicContractResolver drops ignored
    ''' properties for every type.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> _
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements ZenbeVia.IFicheroExportacion.tipoFichero
        Get
            ' Fixed for this class: every FicheroBolsas reports BOLSAS, whatever it holds.
            Return EnumDataExtractor.TipoFichero.BOLSAS
        End Get
    End Property

    ''' <summary>
    ''' Backing cache for dictCampos; it stays Nothing until the first read.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
    <Newtonsoft.Json.JsonIgnore()> _
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements ZenbeVia.IFicheroExportacion.dictCampos
        Get
            ' Built on first read and then kept for the life of the instance, so every later read
            ' returns the same dictionary, and any change a caller makes to it persists.
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If

            Return _dictCampos
        End Get
    End Property

    ''' <summary>
    ''' Codes in the 40000 range describe bag rows and codes in the 41000 range describe line rows,
    ''' stepping by ten. A name may appear in both ranges, as IdBolsa does at 40010 and 41010, but
    ''' each code must be unique because Dictionary.Add throws on a repeated key. For example,
    ''' dictCampos(41050) yields the pair (Cantidad, Integer), which matches
    ''' FicheroBolsasDetalleLineas.Cantidad.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))
        dict.Add(40010, New Tuple(Of String, Type)("IdBolsa", GetType(Integer)))
        dict.Add(40020, New Tuple(Of String, Type)("NumeroBolsa", GetType(Integer)))
        dict.Add(40030, New Tuple(Of String, Type)("NombreBolsa", GetType(String)))
        dict.Add(40040, New Tuple(Of String, Type)("IdUsuario", GetType(Nullable(Of Integer))))
        dict.Add(40050, New Tuple(Of String, Type)("CodUsuario", GetType(Nullable(Of Integer))))
        dict.Add(40060, New Tuple(Of String, Type)("NombreUsuario", GetType(String)))
        dict.Add(40070, New Tuple(Of String, Type)("Lineas", GetType(Integer)))
        dict.Add(40080, New Tuple(Of String, Type)("Unidades", GetType(Integer)))
        dict.Add(40090, New Tuple(Of String, Type)("PVPBolsa", GetType(Decimal)))
        dict.Add(40100, New Tuple(Of String, Type)("PVAlbBolsa", GetType(Decimal)))
        dict.Add(40110, New Tuple(Of String, Type)("PCBolsa", GetType(Decimal)))
        dict.Add(40130, New Tuple(Of String, Type)("UltModifBolsa", GetType(DateTime)))
        dict.Add(40140, New Tuple(Of String, Type)("IdProveedor", GetType(Nullable(Of Integer))))
        dict.Add(40150, New Tuple(Of String, Type)("CodProveedor", GetType(Nullable(Of Integer))))
        dict.Add(40160, New Tuple(Of String, Type)("NombreProveedor", GetType(String)))

        ' Line-row fields start here; IdBolsa repeats under a new code, so line output can carry
        ' the bag identifier too.
        dict.Add(41010, New Tuple(Of String, Type)("IdBolsa", GetType(Integer)))
        dict.Add(41020, New Tuple(Of String, Type)("NumeroLinea", GetType(Integer)))
        dict.Add(41030, New Tuple(Of String, Type)("CNArticulo", GetType(String)))
        dict.Add(41040, New Tuple(Of String, Type)("Denominacion", GetType(String)))
        dict.Add(41050, New Tuple(Of String, Type)("Cantidad", GetType(Integer)))
        dict.Add(41060, New Tuple(Of String, Type)("Bonificadas", GetType(Integer)))
        dict.Add(41070, New Tuple(Of String, Type)("PVP", GetType(Decimal)))
        dict.Add(41080, New Tuple(Of String, Type)("PVAlb", GetType(Decimal)))
        dict.Add(41090, New Tuple(Of String, Type)("PC", GetType(Decimal)))
        dict.Add(41100, New Tuple(Of String, Type)("PCTotal", GetType(Decimal)))
        dict.Add(41110, New Tuple(Of String, Type)("MgPc", GetType(Decimal)))

        Return dict
    End Function

    ''' <summary>
    ''' Header section of the file; FicheroBolsasCabecera is not in the resolver's filtered lists,
    ''' so all its non-ignored properties are written.
    ''' </summary>
    Private _cabecera As FicheroBolsasCabecera
    Public Property cabecera As FicheroBolsasCabecera
        Get
            Return Me._cabecera
        End Get
        Set(value As FicheroBolsasCabecera)
            Me._cabecera = value
        End Set
    End Property

    ''' <summary>
    ''' Bag rows of the file; under DynamicContractResolver each row keeps only the visible names
    ''' plus lineasItem.
    ''' </summary>
    Private _Items As List(Of FicheroBolsasDetalleCabecera)
    Public Property Items As List(Of FicheroBolsasDetalleCabecera)
        Get
            Return Me._Items
        End Get
        Set(value As List(Of FicheroBolsasDetalleCabecera))
            Me._Items = value
        End Set
    End Property
End Class

''' <summary>
''' One bag row. Its property names match the 40xxx catalogue names, which lets
''' DynamicContractResolver keep or drop each one by name.
''' </summary>
Public Class FicheroBolsasDetalleCabecera
    ''' <summary>
    ''' Bag identifier at catalogue code 40010; line rows have a property of the same name under
    ''' code 41010.
    ''' </summary>
    Private _IdBolsa As Integer
    Public Property IdBolsa As Integer
        Get
            Return Me._IdBolsa
        End Get
        Set(value As Integer)
            Me._IdBolsa = value
        End Set
    End Property

    Private _NumeroBolsa As Integer
    Public Property NumeroBolsa As Integer
        Get
            Return Me._NumeroBolsa
        End Get
        Set(value As Integer)
            Me._NumeroBolsa = value
        End Set
    End Property

    Private _NombreBolsa As String
    Public Property NombreBolsa As String
        Get
            Return Me._NombreBolsa
        End Get
        Set(value As String)
            Me._NombreBolsa = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a bag without a user can be told apart from one with user zero; the same holds
    ''' for the other Nullable fields below.
    ''' </summary>
    Private _IdUsuario As Nullable(Of Integer)
    Public Property IdUsuario As Nullable(Of Integer)
        Get
            Return Me._IdUsuario
        End Get
        Set(value As Nullable(Of Integer))
            Me._IdUsuario = value
        End Set
    End Property

    Private _CodUsuario As Nullable(Of Integer)
    Public Property CodUsuario As Nullable(Of Integer)
        Get
            Return Me._CodUsuario
        End Get
        Set(value As Nullable(Of Integer))
            Me._CodUsuario = value
        End Set
    End Property

    Private _NombreUsuario As String
    Public Property NombreUsuario As String
        Get
            Return Me._NombreUsuario
        End Get
        Set(value As String)
            Me._NombreUsuario = value
        End Set
    End Property

    Private _Lineas As Integer
    Public Property Lineas As Integer
        Get
            Return Me._Lineas
        End Get
        Set(value As Integer)
            Me._Lineas = value
        End Set
    End Property

    Private _Unidades As Integer
    Public Property Unidades As Integer
        Get
            Return Me._Unidades
        End Get
        Set(value As Integer)
            Me._Unidades = value
        End Set
    End Property

    Private _PVPBolsa As Decimal
    Public Property PVPBolsa As Decimal
        Get
            Return Me._PVPBolsa
        End Get
        Set(value As Decimal)
            Me._PVPBolsa = value
        End Set
    End Property

    Private _PVAlbBolsa As Decimal
    Public Property PVAlbBolsa As Decimal
        Get
            Return Me._PVAlbBolsa
        End Get
        Set(value As Decimal)
            Me._PVAlbBolsa = value
        End Set
    End Property

    Private _PCBolsa As Decimal
    Public Property PCBolsa As Decimal
        Get
            Return Me._PCBolsa
        End Get
        Set(value As Decimal)
            Me._PCBolsa = value
        End Set
    End Property

    Private _UltModifBolsa As String
    Public Property UltModifBolsa As String
        Get
            Return Me._UltModifBolsa
        End Get
        Set(value As String)
            Me._UltModifBolsa = value
        End Set
    End Property

    Private _IdProveedor As Nullable(Of Integer)
    Public Property IdProveedor As Nullable(Of Integer)
        Get
            Return Me._IdProveedor
        End Get
        Set(value As Nullable(Of Integer))
            Me._IdProveedor = value
        End Set
    End Property

    Private _CodProveedor As Nullable(Of Integer)
    Public Property CodProveedor As Nullable(Of Integer)
        Get
            Return Me._CodProveedor
        End Get
        Set(value As Nullable(Of Integer))
            Me._CodProveedor = value
        End Set
    End Property

    Private _NombreProveedor As String
    Public Property NombreProveedor As String
        Get
            Return Me._NombreProveedor
        End Get
        Set(value As String)
            Me._NombreProveedor = value
        End Set
    End Property

    ''' <summary>
    ''' Nested line rows. The resolver always keeps this name for bag rows, so lines are written
    ''' even when lineasItem is not in the visible list, and each line is then filtered on its own.
    ''' </summary>
    Private _lineasItem As List(Of FicheroBolsasDetalleLineas)
    Public Property lineasItem As List(Of FicheroBolsasDetalleLineas)
        Get
            Return Me._lineasItem
        End Get
        Set(value As List(Of FicheroBolsasDetalleLineas))
            Me._lineasItem = value
        End Set
    End Property
End Class

''' <summary>
''' One line of a bag. Its names match the 41xxx catalogue, and the resolver keeps only those in the
''' visible list, so with none visible each line is written as an empty object.
''' </summary>
Public Class FicheroBolsasDetalleLineas
    ''' <summary>
    ''' Repeats the parent bag's identifier, under catalogue code 41010 rather than 40010.
    ''' </summary>
    Private _IdBolsa As Integer
    Public Property IdBolsa As Integer
        Get
            Return Me._IdBolsa
        End Get
        Set(value As Integer)
            Me._IdBolsa = value
        End Set
    End Property

    Private _NumeroLinea As Integer
    Public Property NumeroLinea As Integer
        Get
            Return Me._NumeroLinea
        End Get
        Set(value As Integer)
            Me._NumeroLinea = value
        End Set
    End Property

    Private _CNArticulo As String
    Public Property CNArticulo As String
        Get
            Return Me._CNArticulo
        End Get
        Set(value As String)
            Me._CNArticulo = value
        End Set
    End Property

    Private _Denominacion As String
    Public Property Denominacion As String
        Get
            Return Me._Denominacion
        End Get
        Set(value As String)
            Me._Denominacion = value
        End Set
    End Property

    ''' <summary>
    ''' Cantidad and Bonificadas are Integer while the price fields below are Decimal, matching the
    ''' types the catalogue records for codes 41050 to 41110.
    ''' </summary>
    Private _Cantidad As Integer
    Public Property Cantidad As Integer
        Get
            Return Me._Cantidad
        End Get
        Set(value As Integer)
            Me._Cantidad = value
        End Set
    End Property

    Private _Bonificadas As Integer
    Public Property Bonificadas As Integer
        Get
            Return Me._Bonificadas
        End Get
        Set(value As Integer)
            Me._Bonificadas = value
        End Set
    End Property

    Private _PVP As Decimal
    Public Property PVP As Decimal
        Get
            Return Me._PVP
        End Get
        Set(value As Decimal)
            Me._PVP = value
        End Set
    End Property

    Private _PVAlb As Decimal
    Public Property PVAlb As Decimal
        Get
            Return Me._PVAlb
        End Get
        Set(value As Decimal)
            Me._PVAlb = value
        End Set
    End Property

    Private _PC As Decimal
    Public Property PC As Decimal
        Get
            Return Me._PC
        End Get
        Set(value As Decimal)
            Me._PC = value
        End Set
    End Property

    Private _PCTotal As Decimal
    Public Property PCTotal As Decimal
        Get
            Return Me._PCTotal
        End Get
        Set(value As Decimal)
            Me._PCTotal = value
        End Set
    End Property

    Private _MgPc As Decimal
    Public Property MgPc As Decimal
        Get
            Return Me._MgPc
        End Get
        Set(value As Decimal)
            Me._MgPc = value
        End Set
    End Property

End Class

''' <summary>
''' Adds nothing to FicheroCabecera; it gives the bag file its own header type for the cabecera
''' property. Since it is outside the resolver's filtered lists, every non-ignored inherited
''' property is serialized.
''' </summary>
Public Class FicheroBolsasCabecera
    Inherits FicheroCabecera
End Class
