''' <summary>
''' Promotions export. tipoFichero and dictCampos carry JsonIgnore, so only cabecera and Items reach
''' the JSON output.
''' </summary>
<Serializable()> _
Public Class FicheroPromociones
    Implements IFicheroExportacion

    ''' <summary>
    ''' Every instance reports PROMOCIONES. The value never depends on what cabecera or Items hold.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> _
    Public ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero Implements ZenbeVia.IFicheroExportacion.tipoFichero
        Get
            Return EnumDataExtractor.TipoFichero.PROMOCIONES
        End Get
    End Property

    ''' <summary>
    ''' Cache behind dictCampos. It stays Nothing until the first read of that property. Only that
    ''' getter ever assigns it, so a change to GenerarDictCampos shows up only in instances that
    ''' have not yet read the table.
    ''' </summary>
    Private _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
    <Newtonsoft.Json.JsonIgnore()> _
    Public ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)) Implements ZenbeVia.IFicheroExportacion.dictCampos
        Get
            ' The field table is built on first read and then reused for the life of this
            ' instance.
            If _dictCampos Is Nothing Then
                _dictCampos = GenerarDictCampos()
            End If

            ' Callers get the cached dictionary itself, not a copy. An Add or Remove on the
            ' returned object changes the field table for every later read on this instance.
            Return _dictCampos
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh table on each call. Inside this class only the dictCampos getter calls it,
    ''' and that happens once per instance.
    ''' </summary>
    Private Function GenerarDictCampos() As Dictionary(Of Integer, Tuple(Of String, Type))
        ' Keys are this export's numeric field codes, from 100010 in steps of 10. Dictionary.Add
        ' throws ArgumentException on a repeated key, so a new field needs an unused code. Each
        ' name matches a property of FicheroPromocionesLineas.
        Dim dict As New Dictionary(Of Integer, Tuple(Of String, Type))
        ' Item1 is the property name and Item2 the type recorded for that field. The codes run
        ' from 100010 to 100120, which is 100010 + 11 × 10, so there are twelve entries and the
        ' next free code in the sequence is 100130.
        dict.Add(100010, New Tuple(Of String, Type)("NombrePromo", GetType(String)))
        ' InicioPromo and FinPromo are listed as DateTime, while FicheroPromocionesLineas declares
        ' both properties as String. The type in this table is the one recorded for the field, not
        ' the property's own type.
        dict.Add(100020, New Tuple(Of String, Type)("InicioPromo", GetType(DateTime)))
        dict.Add(100030, New Tuple(Of String, Type)("FinPromo", GetType(DateTime)))
        ' The hours and the days field are listed as String, the same type as their line
        ' properties, unlike the two dates above.
        dict.Add(100040, New Tuple(Of String, Type)("HoraInicioPromo", GetType(String)))
        dict.Add(100050, New Tuple(Of String, Type)("HoraFinPromo", GetType(String)))
        dict.Add(100060, New Tuple(Of String, Type)("DiasPromo", GetType(String)))
        ' Numeric fields use Nullable types so a line without a value carries Nothing instead of
        ' 0. TipoPromo, ValorPromo, TipoProductosPromo and FinExistencias are declared with the
        ' same Nullable types on the line class.
        dict.Add(100070, New Tuple(Of String, Type)("TipoPromo", GetType(Nullable(Of Integer))))
        dict.Add(100080, New Tuple(Of String, Type)("ValorPromo", GetType(Nullable(Of Decimal))))
        dict.Add(100090, New Tuple(Of String, Type)("TipoProductosPromo", GetType(Nullable(Of Integer))))
        dict.Add(100100, New Tuple(Of String, Type)("ProductosPromo", GetType(String)))
        dict.Add(100110, New Tuple(Of String, Type)("LaboratorioPromo", GetType(String)))
        dict.Add(100120, New Tuple(Of String, Type)("FinExistencias", GetType(Nullable(Of Integer))))

        Return dict
    End Function

    Private _cabecera As FicheroPromocionesCabecera
    ''' <summary>
    ''' Starts as Nothing. No code in this class assigns it, so it holds whatever header the caller
    ''' sets, or Nothing if none was set.
    ''' </summary>
    Public Property cabecera As FicheroPromocionesCabecera
        Get
            Return Me._cabecera
        End Get
        Set(value As FicheroPromocionesCabecera)
            Me._cabecera = value
        End Set
    End Property

    ''' <summary>
    ''' DynamicContractResolver writes only the chosen properties of each line, and null values
    ''' as JSON null.
    ''' </summary>
    Private _Items As List(Of FicheroPromocionesLineas)
    ''' <summary>
    ''' Starts as Nothing, not as an empty list. The setter keeps the caller's list reference, so
    ''' later changes to that list show up in this export.
    ''' </summary>
    Public Property Items As List(Of FicheroPromocionesLineas)
        Get
            Return Me._Items
        End Get
        Set(value As List(Of FicheroPromocionesLineas))
            Me._Items = value
        End Set
    End Property

End Class

''' <summary>
''' One promotion row. Its property names match the names listed in FicheroPromociones.dictCampos.
''' </summary>
Public Class FicheroPromocionesLineas

    ''' <summary>
    ''' Each property passes straight through to its backing field, with no validation, trimming or
    ''' formatting. Text fields may hold Nothing.
    ''' </summary>
    Private _NombrePromo As String
    Public Property NombrePromo As String
        Get
            Return Me._NombrePromo
        End Get
        Set(value As String)
            Me._NombrePromo = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the start date as text. No format is enforced here, so whatever string the caller
    ''' assigns is what the line carries.
    ''' </summary>
    Private _InicioPromo As String
    Public Property InicioPromo As String
        Get
            Return Me._InicioPromo
        End Get
        Set(value As String)
            Me._InicioPromo = value
        End Set
    End Property

    Private _FinPromo As String
    Public Property FinPromo As String
        Get
            Return Me._FinPromo
        End Get
        Set(value As String)
            Me._FinPromo = value
        End Set
    End Property

    Private _HoraInicioPromo As String
    Public Property HoraInicioPromo As String
        Get
            Return Me._HoraInicioPromo
        End Get
        Set(value As String)
            Me._HoraInicioPromo = value
        End Set
    End Property

    Private _HoraFinPromo As String
    Public Property HoraFinPromo As String
        Get
            Return Me._HoraFinPromo
        End Get
        Set(value As String)
            Me._HoraFinPromo = value
        End Set
    End Property

    Private _DiasPromo As String
    Public Property DiasPromo As String
        Get
            Return Me._DiasPromo
        End Get
        Set(value As String)
            Me._DiasPromo = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so a promotion without a type can be left as Nothing. Reading .Value on an empty
    ''' Nullable throws InvalidOperationException, so check HasValue first.
    ''' </summary>
    Private _TipoPromo As Nullable(Of Integer)
    Public Property TipoPromo As Nullable(Of Integer)
        Get
            Return Me._TipoPromo
        End Get
        Set(value As Nullable(Of Integer))
            Me._TipoPromo = value
        End Set
    End Property

    Private _ValorPromo As Nullable(Of Decimal)
    Public Property ValorPromo As Nullable(Of Decimal)
        Get
            Return Me._ValorPromo
        End Get
        Set(value As Nullable(Of Decimal))
            Me._ValorPromo = value
        End Set
    End Property

    Private _TipoProductosPromo As Nullable(Of Integer)
    Public Property TipoProductosPromo As Nullable(Of Integer)
        Get
            Return Me._TipoProductosPromo
        End Get
        Set(value As Nullable(Of Integer))
            Me._TipoProductosPromo = value
        End Set
    End Property

    Private _ProductosPromo As String
    Public Property ProductosPromo As String
        Get
            Return Me._ProductosPromo
        End Get
        Set(value As String)
            Me._ProductosPromo = value
        End Set
    End Property

    Private _LaboratorioPromo As String
    Public Property LaboratorioPromo As String
        Get
            Return Me._LaboratorioPromo
        End Get
        Set(value As String)
            Me._LaboratorioPromo = value
        End Set
    End Property

    ''' <summary>
    ''' Declared Nullable(Of Integer) to match code 100120, the last entry in the field table.
    ''' </summary>
    Private _FinExistencias As Nullable(Of Integer)
    Public Property FinExistencias As Nullable(Of Integer)
        Get
            Return Me._FinExistencias
        End Get
        Set(value As Nullable(Of Integer))
            Me._FinExistencias = value
        End Set
    End Property

End Class

''' <summary>
''' Adds no members, so its content is exactly what FicheroCabecera defines. The cabecera property
''' of the promotions export still accepts only this type.
''' </summary>
Public Class FicheroPromocionesCabecera
    Inherits FicheroCabecera
End Class
