''' <summary>
''' Turns one filter token such as "(3,&gt;=,10)" into an SQL fragment starting with "AND " for
''' appending to a WHERE clause. The constructor splits the token into campo, operador and valor,
''' and cadenaFiltro later resolves campo through dictCampos and builds the fragment. When campo is
''' numeric it is looked up as a key, and otherwise it is matched against the column expression,
''' which also enables type-aware value formatting. Syntax follows ConexionBBDDFactory.TipoConexion,
''' with Access handled separately. An unknown field yields an empty string, while a rejected
''' operator or value also sets cadValida to False, so callers must read cadValida after evaluating
''' cadenaFiltro.
''' </summary>
Public Class FiltroGenerico
    ''' <summary>
    ''' This is the only operator accepted with no value, so it allows a two-part token such as
    ''' "(3,nulo)".
    ''' </summary>
    Private Const OPERADOR_NULO As String = "nulo"
    ''' <summary>
    ''' Whitelist for the generic comparison branch, where the operator is pasted into SQL as-is;
    ''' "contiene" and "fliminf" are matched before this list is consulted.
    ''' </summary>
    Private Shared ReadOnly OPERADORES_COMPARACION As String() = {"=", "<>", "!=", "<", ">", "<=", ">="}

    Private Shared Function OperadorValido(_operador As String) As Boolean
        Return _operador IsNot Nothing AndAlso OPERADORES_COMPARACION.Contains(_operador.Trim)
    End Function

    ''' <summary>
    ''' Numbers parseable under the invariant culture are returned verbatim and unquoted, and
    ''' anything else becomes a quoted string literal. Example: O'Neil gives 'O''Neil', 'abc' gives
    ''' 'abc' (its own wrapping quotes are stripped rather than doubled), and Nothing gives ''.
    ''' </summary>
    Private Shared Function LiteralSql(_texto As String) As String
        Dim numero As Decimal
        If Decimal.TryParse(_texto, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, numero) Then
            Return _texto
        End If
        Dim contenido As String = If(_texto, String.Empty).Trim
        ' The length check keeps a lone "'" from counting as both the opening and the closing
        ' quote.
        If contenido.Length >= 2 AndAlso contenido.StartsWith("'") AndAlso contenido.EndsWith("'") Then
            contenido = contenido.Substring(1, contenido.Length - 2)
        End If
        Return "'" & contenido.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Key is the numeric field id, Item1 the column expression written into SQL, and Item2 the
    ''' .NET type that decides how the value is formatted in the lookup by name.
    ''' </summary>
    Property dictCampos As Dictionary(Of Integer, Tuple(Of String, Type))
    Property campo As String
    Property operador As String
    Property valor As String
    ''' <summary>
    ''' Starts True and is set to False only inside cadenaFiltro, so it reflects the token only
    ''' after that property has been read.
    ''' </summary>
    Property cadValida As Boolean = True

    ''' <summary>
    ''' Empty input leaves every property Nothing, so cadenaFiltro returns an empty string.
    ''' </summary>
    Public Sub New(_cadena As String, _dictCampos As Dictionary(Of Integer, Tuple(Of String, Type)))
        Try
            If Not String.IsNullOrEmpty(_cadena) Then
                dictCampos = _dictCampos
                ' The first and last characters are dropped as the token's wrapper, then the rest
                ' is split on commas with no escaping. A value containing a comma therefore yields
                ' more than three parts and is rejected below. A one-character token makes
                ' Substring throw, which the Catch logs and turns into dictCampos = Nothing.
                Dim listFiltro As List(Of String) = Trim(_cadena).Substring(1, Trim(_cadena).Length - 2).Split({","}, StringSplitOptions.RemoveEmptyEntries).ToList
                ' Accepted shapes are campo,operador,valor or campo,nulo, where "nulo" is compared
                ' case-sensitively here though cadenaFiltro lowercases it. Any other shape leaves
                ' campo, operador and valor as Nothing.
                If listFiltro?.Any AndAlso (listFiltro.Count = 3 OrElse (listFiltro.Count = 2 AndAlso listFiltro(1) = OPERADOR_NULO)) Then
                    Me.campo = listFiltro(0)
                    Me.operador = listFiltro(1)
                    If listFiltro.Count = 3 Then
                        Me.valor = listFiltro(2)
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
            dictCampos = Nothing
        End Try
    End Sub

    ReadOnly Property cadenaFiltro() As String
        Get
            'Source es Numerica, es que es "On The Fly"
            If IsNumeric(Me.campo) Then
                ' campo is a String compared against and used as an Integer key, relying on
                ' late-bound conversion. Example: "3" finds key 3.
                If Me.dictCampos IsNot Nothing AndAlso Me.dictCampos.Any(Function(x) x.Key = Me.campo) Then
                    Select Case operador.ToLower
                        Case OPERADOR_NULO
                            ' Access tests nulls with the ISNULL() function, and the other
                            ' connection types use IS NULL.
                            If ConexionBBDDFactory.TipoConexion = EnumDataExtractor.eTipoConexion.Access Then
                                Return String.Format("AND ISNULL({0})", Me.dictCampos(campo).Item1)
                            Else
                                Return String.Format("AND {0} IS NULL", Me.dictCampos(campo).Item1)
                            End If
                        Case "contiene"
                            If ConexionBBDDFactory.TipoConexion = EnumDataExtractor.eTipoConexion.Access Then
                                ' Quotes are stripped from the value rather than doubled before it
                                ' is embedded in the LIKE pattern, and Access brackets the column
                                ' name.
                                Return String.Format("AND [{0}] LIKE '%{1}%'", Me.dictCampos(campo).Item1, Replace(Me.valor, "'", ""))
                            Else
                                Return String.Format("AND {0} LIKE '%{1}%'", Me.dictCampos(campo).Item1, Replace(Me.valor, "'", ""))
                            End If
                        ' valor counts years back from now, and the bound is January 1 of that
                        ' year. Example: valor "2" run in year Y gives January 1 of Y-2. A
                        ' non-numeric valor makes CInt throw out of the property, since this
                        ' branch has no Try.
                        Case "fliminf"
                            'Si se la pasado el valor "1", se filtra respecto al 01/01/2003 (principio del seguimiento)
                            'sino se filtra en función del valor
                            Dim fecha As New DateTime

                            ' Access compares both sides as yyyyMMddhhnnss text, and the other
                            ' types compare against a 'dd/MM/yy' literal.
                            If ConexionBBDDFactory.TipoConexion = EnumDataExtractor.eTipoConexion.Access Then
                                fecha = Now.AddYears(-CInt(Me.valor))
                                fecha = DateSerial(fecha.Year, 1, 1)
                                Return String.Format(
                                "AND {0} >= {1}",
                                "Format(" & Me.dictCampos(campo).Item1 & ",'yyyyMMddhhnnss')",
                                "Format(#" & fecha.ToString("MM/dd/yyyy HH:mm:ss") & "#,'yyyyMMddhhnnss')")
                            Else
                                fecha = Now.AddYears(-CInt(Me.valor))
                                fecha = DateSerial(fecha.Year, 1, 1)
                                Return String.Format(
                                "AND {0} >= '{1}'",
                                Me.dictCampos(campo).Item1,
                                fecha.ToString("dd/MM/yy"))
                            End If
                        Case Else
                            ' Any operator not in the whitelist marks the filter invalid instead
                            ' of reaching the SQL.
                            If Not OperadorValido(operador) Then
                                Me.cadValida = False
                                Return String.Empty
                            End If
                            ' A "|" in the value switches to an IN list and ignores the operator.
                            ' Example: "A|B|3" gives IN ('A','B',3), because each item passes
                            ' through LiteralSql.
                            If Not Me.valor.Contains("|") Then
                                Return String.Format("AND {0} {1} {2}", Me.dictCampos(Me.campo).Item1, operador, LiteralSql(Me.valor))
                            Else
                                Return String.Format("AND {0} IN ({1})", Me.dictCampos(Me.campo).Item1, String.Join(",", Me.valor.Split({"|"}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf LiteralSql)))
                            End If
                    End Select
                Else
                    ' An id missing from the dictionary gives no condition and leaves cadValida
                    ' True.
                    Return String.Empty
                End If

                'Source es Campo directamente, es que viene de fichero
            Else
                ' Lookup by name matches campo against the column expression, and the first match
                ' wins when duplicates exist.
                If Me.dictCampos IsNot Nothing AndAlso Me.dictCampos.Any(Function(x) x.Value.Item1 = Me.campo) Then
                    Dim camposFiltro As KeyValuePair(Of Integer, Tuple(Of String, Type)) = Me.dictCampos.Where(Function(x) x.Value.Item1 = Me.campo).FirstOrDefault

                    Select Case operador.ToLower
                        Case OPERADOR_NULO
                            If ConexionBBDDFactory.TipoConexion = EnumDataExtractor.eTipoConexion.Access Then
                                Return String.Format("AND ISNULL({0})", camposFiltro.Value.Item1)
                            Else
                                Return String.Format("AND {0} IS NULL", camposFiltro.Value.Item1)
                            End If
                        Case "contiene"
                            If ConexionBBDDFactory.TipoConexion = EnumDataExtractor.eTipoConexion.Access Then
                                Return String.Format("AND [{0}] LIKE '%{1}%'", camposFiltro.Value.Item1, Replace(Me.valor, "'", ""))
                            Else
                                Return String.Format("AND {0} LIKE '%{1}%'", camposFiltro.Value.Item1, Replace(Me.valor, "'", ""))
                            End If
                        Case Else
                            If Not OperadorValido(operador) Then
                                Me.cadValida = False
                                Return String.Empty
                            End If
                            ' IN lists are built before the type dispatch, so list items are never
                            ' checked against the field type.
                            If Me.valor.Contains("|") Then
                                Return String.Format("AND {0} IN ({1})", camposFiltro.Value.Item1, String.Join(",", Me.valor.Split({"|"}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf LiteralSql)))
                            Else
                                Dim fieldType As Type = camposFiltro.Value.Item2

                                Try
                                    ' Select Case compares Type objects, so the nullable and
                                    ' non-nullable forms are each listed explicitly.
                                    Select Case fieldType
                                        Case GetType(String)
                                            Return String.Format("AND {0} {1} {2}", camposFiltro.Value.Item1, operador, LiteralSql(Me.valor))
                                        Case GetType(Integer), GetType(Integer?)
                                            Dim intVal As Integer
                                            ' Parsing follows the current culture, and the value
                                            ' is stored back into valor and written unquoted.
                                            If IsNumeric(Me.valor) AndAlso Integer.TryParse(Me.valor, intVal) Then
                                                Me.valor = CInt(Me.valor)
                                                Return String.Format("AND {0} {1} {2}", camposFiltro.Value.Item1, operador, Me.valor)
                                            Else
                                                ' Invalid values only set the flag and fall through
                                                ' to the final Return String.Empty.
                                                Me.cadValida = False
                                            End If
                                        Case GetType(Decimal), GetType(Decimal?)
                                            Dim decVal As Decimal
                                            ' The value is written exactly as typed and unquoted.
                                            ' Only its parse under the current culture is checked.
                                            If IsNumeric(Me.valor) AndAlso Decimal.TryParse(Me.valor, decVal) Then
                                                Return String.Format("AND {0} {1} {2}", camposFiltro.Value.Item1, operador, Me.valor)
                                            Else
                                                Me.cadValida = False
                                            End If
                                        Case GetType(DateTime), GetType(DateTime?)
                                            If Not String.IsNullOrEmpty(Me.valor) Then
                                                Dim fecha As DateTime
                                                ' Three invariant formats are accepted: dd/MM/yy,
                                                ' dd/MM/yy HH:mm:ss and MM/yyyy. Anything else marks
                                                ' the filter invalid.
                                                If (DateTime.TryParseExact(Me.valor, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) OrElse
                                                        DateTime.TryParseExact(Me.valor, "dd/MM/yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) OrElse
                                                        DateTime.TryParseExact(Me.valor, "MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha)) Then

                                                    If ConexionBBDDFactory.TipoConexion = EnumDataExtractor.eTipoConexion.Access Then
                                                        ' Access re-parses the value to find which format
                                                        ' matched, then compares the column and the value
                                                        ' both rendered as yyyyMMddhhnnss text, so the
                                                        ' comparison is textual.
                                                        If DateTime.TryParseExact(Me.valor, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                                                            Return String.Format("AND {0} {1} {2}", "Format(" & camposFiltro.Value.Item1 & ",'yyyyMMddhhnnss')", operador, "Format(#" & fecha.ToString("MM/dd/yyyy") & "#,'yyyyMMddhhnnss')")
                                                        ElseIf DateTime.TryParseExact(Me.valor, "MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                                                            Return String.Format("AND {0} {1} {2}", "Format(" & camposFiltro.Value.Item1 & ",'yyyyMMddhhnnss')", operador, "Format(#" & fecha.ToString("MM/yyyy") & "#,'yyyyMMddhhnnss')")
                                                        ElseIf DateTime.TryParseExact(Me.valor, "dd/MM/yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                                                            Return String.Format("AND {0} {1} {2}", "Format(" & camposFiltro.Value.Item1 & ",'yyyyMMddhhnnss')", operador, "Format(#" & fecha.ToString("MM/dd/yyyy HH:mm:ss") & "#,'yyyyMMddhhnnss')")
                                                        Else
                                                            Return String.Empty
                                                        End If
                                                    Else
                                                        ' The full date-time form is tried first so a value
                                                        ' with a time is not handled as a plain date.
                                                        If DateTime.TryParseExact(Me.valor, "dd/MM/yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                                                            ' With "=" the column is formatted to the same text
                                                            ' as the value, so the match ignores anything finer
                                                            ' than the shown parts.
                                                            If operador.Equals("=") Then
                                                                Return String.Format("AND FORMAT({0}, 'dd/MM/yy HH:mm:ss') {1} '{2}'", camposFiltro.Value.Item1, operador, fecha.ToString("dd/MM/yy HH:mm:ss"))
                                                            Else
                                                                Return String.Format("AND {0} {1} '{2}'", camposFiltro.Value.Item1, operador, fecha.ToString("dd/MM/yy HH:mm:ss"))
                                                            End If
                                                        ElseIf DateTime.TryParseExact(Me.valor, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                                                            If operador.Equals("=") Then
                                                                Return String.Format("AND FORMAT({0}, 'dd/MM/yy') {1} '{2}'", camposFiltro.Value.Item1, operador, fecha.ToString("dd/MM/yy"))
                                                            ElseIf operador.Equals("<=") Then
                                                                ' "<=" on a plain date is widened to the end of that
                                                                ' day. Example: "31/01/24" becomes '31/01/24
                                                                ' 23:59:59', so rows later that day still match.
                                                                Return String.Format("AND {0} {1} '{2} 23:59:59'", camposFiltro.Value.Item1, operador, fecha.ToString("dd/MM/yy"))
                                                            Else
                                                                Return String.Format("AND {0} {1} '{2}'", camposFiltro.Value.Item1, operador, fecha.ToString("dd/MM/yy"))
                                                            End If
                                                        ElseIf DateTime.TryParseExact(Me.valor, "MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                                                            ' As in Access, MM/yyyy stands for the first day of that month.
                                                            Return String.Format("AND {0} {1} '{2}'", camposFiltro.Value.Item1, operador, fecha.ToString("dd/MM/yy"))
                                                        Else
                                                            Return String.Empty
                                                        End If
                                                    End If
                                                Else
                                                    Me.cadValida = False
                                                    Return String.Empty
                                                End If
                                            Else
                                                ' An empty value for a date field is invalid.
                                                Me.cadValida = False
                                            End If
                                        Case GetType(TimeSpan), GetType(TimeSpan?)
                                            If Not String.IsNullOrEmpty(Me.valor) Then
                                                Dim tiempo As TimeSpan
                                                ' Accepts the invariant "g" and "G" TimeSpan
                                                ' formats. The literal keeps only hours and minutes.
                                                ' Example: "1:30:45" gives '01:30', so seconds and
                                                ' days are dropped.
                                                If TimeSpan.TryParseExact(Me.valor, "g", Globalization.CultureInfo.InvariantCulture, Globalization.TimeSpanStyles.None, tiempo) OrElse
                                                        TimeSpan.TryParseExact(Me.valor, "G", Globalization.CultureInfo.InvariantCulture, Globalization.TimeSpanStyles.None, tiempo) Then
                                                    Return String.Format("AND {0} {1} '{2}'", camposFiltro.Value.Item1, operador, tiempo.ToString("hh\:mm"))
                                                Else
                                                    Me.cadValida = False
                                                End If
                                            Else
                                                Me.cadValida = False
                                            End If
                                        ' Field types without a rule give no condition and leave
                                        ' cadValida True.
                                        Case Else
                                            Return String.Empty
                                    End Select
                                Catch ex As Exception
                                    ' Any exception is logged and yields no condition, without
                                    ' changing cadValida.
                                    Utils.Log(ex.ToString, Nothing)
                                    Return String.Empty
                                End Try
                                ' Reached only by the invalid-value branches above that set
                                ' cadValida without returning.
                                Return String.Empty
                            End If
                    End Select
                Else
                    Return String.Empty
                End If
            End If
        End Get
    End Property

End Class
