''' <summary>
''' Exposes an export file's type and its numbered fields, each with a name and a Type.
''' </summary>
Public Interface IFicheroExportacion
    ReadOnly Property tipoFichero As EnumDataExtractor.TipoFichero
    ReadOnly Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
End Interface
