Imports System.Xml
Imports System.Math
Imports System.Text.RegularExpressions

''' <summary>
''' This builds a CFDI 3.3 payroll receipt with the nomina 1.2 complement. Comprobante, Emisor,
''' Receptor and Complemento check their own fields when constructed. CrearNomina adds the
''' cross-field rules, then writes, seals and validates the file.
''' </summary>
Public Class Nomina

    ''' <summary>
    ''' Header data for cfdi:Comprobante. Strings are trimmed before they are checked and
    ''' stored; the amounts are taken from the Complemento when writing.
    ''' </summary>
    Public Class Comprobante

        ''' <summary>
        ''' Confirmacion keeps its empty default unless a non-blank value passes the catalog check.
        ''' NominaXML writes the Confirmacion attribute only when this property's length is above 0,
        ''' so the empty string works as the "absent" marker for the whole write path.
        ''' </summary>
        Public ReadOnly Property Confirmacion As String = ""

        ''' <summary>
        ''' Fecha is written to the Comprobante Fecha attribute. VerificarNomina also uses its year
        ''' as the exclusive upper bound for CompensacionSaldosAFavor.Año, so a receipt dated in one
        ''' year accepts only earlier years there.
        ''' </summary>
        Public ReadOnly Property Fecha As Date

        ''' <summary>
        ''' Folio holds the trimmed text that passed the catCFDI_String Folio check, and NominaXML
        ''' copies it to the Folio attribute unchanged.
        ''' </summary>
        Public ReadOnly Property Folio As String = ""

        ''' <summary>
        ''' LugarExpedicion holds the trimmed text that passed IsNumeric. The five-digit form exists
        ''' only in the written XML, never in this property, so code reading the property sees the
        ''' value as supplied.
        ''' </summary>
        Public ReadOnly Property LugarExpedicion As String = ""

        ''' <summary>
        ''' Serie holds the trimmed text that passed the catCFDI_String Serie check, and NominaXML
        ''' copies it to the Serie attribute unchanged.
        ''' </summary>
        Public ReadOnly Property Serie As String = ""

        Public ReadOnly Property Total As Double = 0

        ''' <summary>
        ''' Checks run in parameter order: Folio, Serie, Fecha, LugarExpedicion, then Confirmacion.
        ''' The first failure throws ArgumentException, so the caller never receives a half-filled
        ''' Comprobante. Each string argument is trimmed before use, so a Nothing argument raises
        ''' NullReferenceException rather than one of the messages below.
        ''' </summary>
        Public Sub New(ByVal Folio As String, ByVal Serie As String, ByVal Fecha As Date, ByVal LugarExpedicion As String, Optional ByVal Confirmacion As String = "")
            ' The same trimmed value is checked and then stored, so surrounding spaces never reach
            ' the Folio attribute.
            If Not catCFDI_String(Folio.Trim, globales.opCATCFDI_String.Folio) Then
                Throw New System.ArgumentException("Error (Comprobante-Nomina): El campo Folio debe contener un valor numérico")
            Else
                Me.Folio = Folio.Trim
            End If

            If Not catCFDI_String(Serie.Trim, globales.opCATCFDI_String.Serie) Then
                Throw New System.ArgumentException("Error (Comprobante-Nomina): El campo Serie debe contener como mínimo un caracter")
            Else
                Me.Serie = Serie.Trim
            End If

            If Not IsDate(Fecha) Then
                Throw New System.ArgumentException("Error (Comprobante-Nomina): El campo Fecha debe contener un dato de tipo date/time")
            Else
                Me.Fecha = Fecha
            End If

            ' Only the numeric form is checked here; the five-digit form is produced when
            ' writing, by zero-padding.
            If Not IsNumeric(LugarExpedicion.Trim) Then
                ' IsNumeric also accepts text with a decimal part. Such a value is stored as
                ' given, and only the CInt call in NominaXML turns it into a whole number before
                ' padding to five digits.
                Throw New System.ArgumentException("Error (Comprobante-Nomina): El campo LugarExpedicion del Comprobante debe contener 5 caracteres correspondiente al codigo postal del emisor")
            Else
                Me.LugarExpedicion = LugarExpedicion.Trim
            End If

            ' Confirmacion is optional; a blank value leaves the attribute out.
            If Confirmacion.Trim.Length > 0 Then
                If Not catCFDI_String(Confirmacion.Trim, globales.opCATCFDI_String.Confirmacion) Then
                    Throw New System.ArgumentException("Error (Comprobante): El campo Confirmacion contiene caracteres ó cantidad de caracteres no permitidos")
                Else
                    Me.Confirmacion = Confirmacion.Trim
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Emisor carries the three cfdi:Emisor attributes, which NominaXML writes whatever their
    ''' content. The constructor throws as soon as one of them fails its check, so a constructed
    ''' Emisor holds only values that passed.
    ''' </summary>
    Public Class Emisor

        Public ReadOnly Property Nombre As String = ""

        Public ReadOnly Property RegimenFiscal As String = ""

        ''' <summary>
        ''' Rfc drives two decisions in VerificarNomina. It must equal rfclicencia when tipolicencia
        ''' is "P" or "T", and a 13-character value selects the rules that require an 18-character
        ''' Curp on Nomina.Emisor.
        ''' </summary>
        Public ReadOnly Property Rfc As String = ""

        ''' <summary>
        ''' As in Comprobante, checks run in parameter order and the first failure throws
        ''' ArgumentException. Because each argument is trimmed first, a Nothing argument fails with
        ''' NullReferenceException instead.
        ''' </summary>
        Public Sub New(ByVal Rfc As String, ByVal Nombre As String, ByVal RegimenFiscal As String)
            ' The RFC is upper-cased before checking and storing, so lower-case input is
            ' accepted. Its length later decides which RFC branch VerificarNomina takes.
            If Not catCFDI_String(Rfc.Trim.ToUpper, globales.opCATCFDI_String.RFC) Then
                Throw New System.ArgumentException("Error (Emisor-Nomina): El campo Rfc del Emisor no cumple con el requisito")
            Else
                Me.Rfc = Rfc.Trim.ToUpper
            End If

            ' Emisor and Receptor use the same catCFDI_String Nombre option, so both names follow
            ' a single rule and changing that option affects both nodes.
            If Not catCFDI_String(Nombre.Trim, globales.opCATCFDI_String.Nombre) Then
                Throw New System.ArgumentException("Error (Emisor-Nomina): El campo Nombre del Emisor no cumple con el requisito")
            Else
                Me.Nombre = Nombre.Trim
            End If

            ' RegimenFiscal only has to be non-blank; there is no catalog check here.
            If RegimenFiscal.Trim.Length = 0 Then
                Throw New System.ArgumentException("Error (Emisor-Nomina): El Emisor debe incluir el regimen fiscal del catálogo del SAT")
            Else
                Me.RegimenFiscal = RegimenFiscal.Trim
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Receptor stores only Rfc and Nombre. The UsoCFDI attribute of cfdi:Receptor is not kept
    ''' here, and NominaXML writes it as a fixed value between the two.
    ''' </summary>
    Public Class Receptor

        Public ReadOnly Property Nombre As String = ""

        Public ReadOnly Property Rfc As String = ""

        ''' <summary>
        ''' The RFC is upper-cased before it is checked and stored, exactly as in Emisor, so
        ''' lower-case input is accepted and is written to the XML in upper case.
        ''' </summary>
        Public Sub New(ByVal Rfc As String, ByVal Nombre As String)
            If Not catCFDI_String(Rfc.Trim.ToUpper, globales.opCATCFDI_String.RFC) Then
                Throw New System.ArgumentException("Error (Receptor-Nomina): El campo Rfc del Receptor no cumple con el requisito")
            Else
                Me.Rfc = Rfc.Trim.ToUpper
            End If

            If Not catCFDI_String(Nombre.Trim, globales.opCATCFDI_String.Nombre) Then
                Throw New System.ArgumentException("Error (Receptor-Nomina): El campo Nombre del Receptor no cumple con el requisito")
            Else
                Me.Nombre = Nombre.Trim
            End If
        End Sub

    End Class

    ''' <summary>
    ''' UUIDs are stored upper-cased, in the order added, with no duplicate filtering.
    ''' </summary>
    Public Class CfdiRelacionados

        ''' <summary>
        ''' vUUID keeps the UUID strings in an ArrayList, which holds them as Objects; Value
        ''' converts the element back to String on return.
        ''' </summary>
        Dim vUUID As New ArrayList

        ''' <summary>
        ''' A UUID that fails the check throws and leaves vUUID unchanged, so earlier additions
        ''' survive a failed call. Adding the same UUID twice stores it twice, and NominaXML then
        ''' writes two identical CfdiRelacionado elements.
        ''' </summary>
        Public Sub AgregarUUID(ByVal UUID As String)
            If Not catCFDI_String(UUID.Trim.ToUpper, globales.opCATCFDI_String.UUID) Then
                Throw New ArgumentException("Error (CfdiRelacionados): El campo UUID del nodo CfdiRelacionado no cumple con el requisito")
            Else
                vUUID.Add(UUID.Trim.ToUpper)
            End If
        End Sub

        ''' <summary>
        ''' This is the exact number of UUIDs; unlike the complemento arrays there is no empty
        ''' slot.
        ''' </summary>
        Public Function Count() As Long
            ' Count returns Long although ArrayList.Count is an Integer. NominaXML loops with a
            ' Long index from 0 to Count - 1, and VerificarNomina refuses a passed object whose
            ' Count is 0.
            Return vUUID.Count
        End Function

        ''' <summary>
        ''' Item is zero-based, matching the loop in NominaXML. An index outside 0 to Count - 1
        ''' makes the ArrayList throw ArgumentOutOfRangeException.
        ''' </summary>
        Public Function Value(ByVal Item As Integer) As String
            Return vUUID(Item)
        End Function

    End Class

    ''' <summary>
    ''' This holds the nomina12 complement. The NominaReceptor is required at construction, and
    ''' the other sections are optional and attached with the Agregar methods. Calling an
    ''' Agregar method again replaces the earlier section, and the Existe functions report
    ''' whether a section was attached.
    ''' </summary>
    Public Class Complemento

        ''' <summary>
        ''' Each flag starts False and is set True by its Agregar method, and nothing resets it.
        ''' NominaXML and VerificarNomina decide whether a section exists from these flags through
        ''' the Existe functions, rather than by testing the stored object for Nothing.
        ''' </summary>
        Private ded As Boolean = False
        Private emi As Boolean = False
        Private inc As Boolean = False
        Private otros As Boolean = False
        Private per As Boolean = False
        ''' <summary>
        ''' rec is set only by the constructor, which throws when the NominaReceptor is missing, so
        ''' ExisteReceptor returns True on every constructed Complemento.
        ''' </summary>
        Private rec As Boolean = False

        ''' <summary>
        ''' FechaFinalPago closes the paid period. VerificarNomina refuses it when it falls before
        ''' FechaInicialPago or before FechaInicioRelLaboral, and it is the reference date from
        ''' which the Antigüedad value is measured backwards.
        ''' </summary>
        Public ReadOnly Property FechaFinalPago As Date

        ''' <summary>
        ''' FechaInicialPago may equal FechaFinalPago but may not come after it. It is written as
        ''' yyyy-MM-dd.
        ''' </summary>
        Public ReadOnly Property FechaInicialPago As Date

        ''' <summary>
        ''' FechaPago is written as yyyy-MM-dd and takes part in no cross-field check in
        ''' VerificarNomina.
        ''' </summary>
        Public ReadOnly Property FechaPago As Date

        ''' <summary>
        ''' NumDiasPagados holds the argument rounded to three decimals, and NominaXML writes it
        ''' with exactly three decimals, so 15 becomes "15.000".
        ''' </summary>
        Public ReadOnly Property NumDiasPagados As Double = 0

        ''' <summary>
        ''' TipoNomina selects the PeriodicidadPago rule in VerificarNomina. O requires a value that
        ''' converts to an Integer of at most 10, and E requires one that converts to exactly 99.
        ''' </summary>
        Public ReadOnly Property TipoNomina As opTipoNomina

        ''' <summary>
        ''' -1 marks a total as not declared. It is the default and constructors accept it. The
        ''' XML writer omits the attribute and VerificarNomina counts it as 0.
        ''' </summary>
        Public ReadOnly Property TotalDeducciones As Double = -1

        ''' <summary>
        ''' TotalOtrosPagos must stay -1 unless an OtrosPagos node is attached, and it must then
        ''' equal the sum of the OtroPago amounts. It is also added into SubTotal, Total and the
        ''' Concepto amounts.
        ''' </summary>
        Public ReadOnly Property TotalOtrosPagos As Double = -1

        ''' <summary>
        ''' TotalPercepciones must stay -1 unless a Percepciones node is attached, and it must then
        ''' equal TotalSueldos + TotalSeparacionIndemnizacion + TotalJubilacionPensionRetiro. Added
        ''' to TotalOtrosPagos, it forms SubTotal.
        ''' </summary>
        Public ReadOnly Property TotalPercepciones As Double = -1

        ''' <summary>
        ''' Version is fixed at "1.2" and copied to the Version attribute of nomina12:Nomina; no
        ''' constructor argument changes it.
        ''' </summary>
        Public ReadOnly Property Version As String = "1.2"

        ''' <summary>
        ''' NominaXML writes the member names literally through ToString, so renaming a member
        ''' changes the TipoNomina attribute of every receipt.
        ''' </summary>
        Public Enum opTipoNomina

            O

            E

        End Enum

        ''' <summary>
        ''' Dates and amounts are validated before the NominaReceptor, so a bad total is reported
        ''' before a missing receptor. Only the receptor is stored at construction; every other
        ''' section has to be attached afterwards with its Agregar method.
        ''' </summary>
        Public Sub New(ByVal TipoNomina As opTipoNomina, ByVal FechaPago As Date, ByVal FechaInicialPago As Date, ByVal FechaFinalPago As Date, ByVal NumDiasPagados As Double, ByVal Receptor As NominaReceptor, Optional ByVal TotalPercepciones As Double = -1, Optional ByVal TotalDeducciones As Double = -1, Optional ByVal TotalOtrosPagos As Double = -1)
            ' O and E are 0 and 1, so an integer cast outside that range is refused.
            If Not (TipoNomina >= opTipoNomina.O And TipoNomina <= opTipoNomina.E) Then
                Throw New System.ArgumentException("Error (Nomina): El campo TipoNomina solo comprende entre valores ""O"" y ""E""")
            Else
                Me.TipoNomina = TipoNomina
            End If

            If Not IsDate(FechaPago) Then
                Throw New System.ArgumentException("Error (Nomina): El campo FechaPago debe ser del tipo 'Date'")
            Else
                Me.FechaPago = FechaPago
            End If

            If Not IsDate(FechaInicialPago) Then
                Throw New System.ArgumentException("Error (Nomina): El campo FechaInicialPago debe ser del tipo 'Date'")
            Else
                Me.FechaInicialPago = FechaInicialPago
            End If

            If Not IsDate(FechaFinalPago) Then
                Throw New System.ArgumentException("Error (Nomina): El campo FechaFinalPago debe ser del tipo 'Date'")
            Else
                Me.FechaFinalPago = FechaFinalPago
            End If

            ' The catalog check sees the three-decimal text, so the range test applies to the
            ' rounded value, not to the raw argument.
            If Not catCFDI_String(FormatNumber(NumDiasPagados, 3, , , TriState.False), globales.opCATCFDI_String.NumDiasPagados) Then
                Throw New System.ArgumentException("Error (Nomina): El campo NumDiasPagados solo comprende entre 0.001 y 5490.000")
            Else
                ' FormatNumber here runs under the culture the calling thread has when the
                ' Complemento is built; the es-MX switch happens only later in
                ' VerificarNomina. The text is converted straight back to Double, so the
                ' stored value is NumDiasPagados rounded to three decimals, e.g. 15.0004
                ' becomes 15.
                Me.NumDiasPagados = FormatNumber(NumDiasPagados, 3)
            End If

            ' Only values below -1 are refused, so the -1 marker passes through as "not
            ' declared".
            If TotalPercepciones < -1 Then
                Throw New System.ArgumentException("Error (Nomina): El campo TotalPercepciones debe ser mayor o igual a cero")
            Else
                Me.TotalPercepciones = TotalPercepciones
            End If

            If TotalDeducciones < -1 Then
                Throw New System.ArgumentException("Error (Nomina): El campo TotalDeducciones debe ser mayor o igual a cero")
            Else
                Me.TotalDeducciones = TotalDeducciones
            End If

            If TotalOtrosPagos < -1 Then
                Throw New System.ArgumentException("Error (Nomina): El campo TotalOtrosPagos debe ser mayor o igual a cero")
            Else
                Me.TotalOtrosPagos = TotalOtrosPagos
            End If

            ' The NominaReceptor is mandatory; the XML writer also refuses a Complemento
            ' without it.
            If IsNothing(Receptor) Then
                Throw New System.ArgumentException("Error (Nomina): No ha agregado un tipo NominaReceptor válido")
            Else
                rec = True
                Me.vReceptor = Receptor
            End If

        End Sub

        ''' <summary>
        ''' These fields hold the attached sections by reference. Apart from vReceptor, which the
        ''' constructor sets, each stays Nothing until its Agregar method runs. The Valor functions
        ''' hand them out unchanged, so callers check the matching Existe flag first.
        ''' </summary>
        Private vDeducciones As NominaDeducciones
        Private vEmisor As NominaEmisor
        Private vIncapacidades As NominaIncapacidades
        Private vOtrosPagos As NominaOtrosPagos
        Private vPercepciones As NominaPercepciones
        Private vReceptor As NominaReceptor

        ''' <summary>
        ''' The object is kept by reference, so Deduccion lines added to it after this call still
        ''' appear in the XML and still count in VerificarNomina. An attached Deducciones node that
        ''' ends up with no Deduccion lines is refused there.
        ''' </summary>
        Public Sub AgregarNominaDeducciones(ByVal Deducciones As NominaDeducciones)
            If IsNothing(Deducciones) Then
                Throw New System.ArgumentException("Error (Nomina): No ha agregado un tipo NominaDeducciones válido")
            Else
                ded = True
                Me.vDeducciones = Deducciones
            End If
        End Sub

        ''' <summary>
        ''' Attaching a NominaEmisor is optional here. VerificarNomina demands one when TipoContrato
        ''' converts to 1 through 8, and when the emitter RFC has 13 characters an attached one must
        ''' carry an 18-character Curp.
        ''' </summary>
        Public Sub AgregarNominaEmisor(ByVal Emisor As NominaEmisor)
            If IsNothing(Emisor) Then
                Throw New System.ArgumentException("Error (Nomina): No ha agregado un tipo NominaEmisor válido")
            Else
                emi = True
                Me.vEmisor = Emisor
            End If
        End Sub

        ''' <summary>
        ''' An attached Incapacidades node must be matched by a TipoPercepcion "014" line or a
        ''' TipoDeduccion "006" line, otherwise VerificarNomina throws in its final Incapacidades
        ''' block.
        ''' </summary>
        Public Sub AgregarNominaIncapacidades(ByVal Incapacidades As NominaIncapacidades)
            If IsNothing(Incapacidades) Then
                Throw New System.ArgumentException("Error (Nomina): No ha agregado un tipo NominaIncapacidad válido")
            Else
                inc = True
                Me.vIncapacidades = Incapacidades
            End If
        End Sub

        ''' <summary>
        ''' An attached OtrosPagos node needs at least one OtroPago, and TotalOtrosPagos must then
        ''' equal the sum of their amounts to two decimals.
        ''' </summary>
        Public Sub AgregarNominaOtrosPagos(ByVal OtrosPagos As NominaOtrosPagos)
            If IsNothing(OtrosPagos) Then
                Throw New System.ArgumentException("Error (Nomina): No ha agregado un tipo NominaOtrosPagos válido")
            Else
                otros = True
                Me.vOtrosPagos = OtrosPagos
            End If
        End Sub

        ''' <summary>
        ''' An attached Percepciones node needs at least one Percepcion line. Its totals and
        ''' subtotals are cross-checked against those lines in VerificarNomina.
        ''' </summary>
        Public Sub AgregarNominaPercepciones(ByVal Percepciones As NominaPercepciones)
            If IsNothing(Percepciones) Then
                Throw New System.ArgumentException("Error (Nomina): No ha agregado un tipo NominaPercepciones válido")
            Else
                per = True
                Me.vPercepciones = Percepciones
            End If
        End Sub

        ''' <summary>
        ''' The Existe functions only report the flags. Since each flag is set together with its
        ''' field, a False result means the matching Valor function returns Nothing.
        ''' </summary>
        Public Function ExisteDeducciones() As Boolean
            Return ded
        End Function

        Public Function ExisteEmisor() As Boolean
            Return emi
        End Function

        Public Function ExisteIncapacidades() As Boolean
            Return inc
        End Function

        Public Function ExisteOtrosPagos() As Boolean
            Return otros
        End Function

        Public Function ExistePercepciones() As Boolean
            Return per
        End Function

        Public Function ExisteReceptor() As Boolean
            Return rec
        End Function

        ''' <summary>
        ''' The Valor functions return the stored object itself, so changes made through the
        ''' returned reference affect this Complemento and what NominaXML writes.
        ''' </summary>
        Public Function ValorDeducciones() As NominaDeducciones
            Return vDeducciones
        End Function

        Public Function ValorEmisor() As NominaEmisor
            Return vEmisor
        End Function

        Public Function ValorIncapacidades() As NominaIncapacidades
            Return vIncapacidades
        End Function

        Public Function ValorOtrosPagos() As NominaOtrosPagos
            Return vOtrosPagos
        End Function

        Public Function ValorPercepciones() As NominaPercepciones
            Return vPercepciones
        End Function

        ''' <summary>
        ''' ValorReceptor is the one Valor function that never returns Nothing on a constructed
        ''' Complemento, which is why VerificarNomina reads it without testing ExisteReceptor.
        ''' </summary>
        Public Function ValorReceptor() As NominaReceptor
            Return vReceptor
        End Function

        ''' <summary>
        ''' NominaDeducciones groups Deduccion lines with two optional totals. VerificarNomina
        ''' requires TotalImpuestosRetenidos to match the type "002" lines and TotalOtrasDeducciones
        ''' to match all other lines, and Complemento.TotalDeducciones to equal the two totals
        ''' together.
        ''' </summary>
        Public Class NominaDeducciones

            ''' <summary>
            ''' One Deduccion line. Its TipoDeduccion is compared as exact text in VerificarNomina,
            ''' so "2" does not select the "002" rules and falls among the other deductions.
            ''' </summary>
            Public Class NominaDeduccionesDeduccion

                Public ReadOnly Property Clave As String = ""

                Public ReadOnly Property Concepto As String = ""

                Public ReadOnly Property Importe As Double = 0

                ''' <summary>
                ''' TipoDeduccion only has to be non-blank here. It is written to the XML exactly as
                ''' stored.
                ''' </summary>
                Public ReadOnly Property TipoDeduccion As String = ""

                ''' <summary>
                ''' The fields are checked in parameter order, and the first failure throws
                ''' ArgumentException.
                ''' </summary>
                Public Sub New(ByVal TipoDeduccion As String, ByVal Clave As String, ByVal Concepto As String, ByVal Importe As Double)
                    If TipoDeduccion.Trim.Length = 0 Then
                        Throw New System.ArgumentException("Error (NominaDeduccionesDeduccion): El campo Tipo debe contener un valor de c_TipoDeduccion")
                    Else
                        Me.TipoDeduccion = TipoDeduccion.Trim
                    End If

                    ' Deduccion, Percepcion and OtroPago lines share the catCFDI_String Clave and
                    ' Concepto options, so the three line types follow the same text rules.
                    If Not catCFDI_String(Clave.Trim, globales.opCATCFDI_String.Clave) Then
                        Throw New System.ArgumentException("Error (NominaDeduccionesDeduccion): El campo Clave debe contener como mínimo 3 caracteres y maximo 15")
                    Else
                        Me.Clave = Clave.Trim
                    End If

                    If Not catCFDI_String(Concepto.Trim, globales.opCATCFDI_String.Concepto) Then
                        Throw New System.ArgumentException("Error (NominaDeduccionesDeduccion): El campo Concepto debe contener como mínimo 1 caracteres y maximo 100")
                    Else
                        Me.Concepto = Concepto.Trim
                    End If

                    ' Importe must be positive; 0 is refused.
                    If Importe <= 0 Then
                        Throw New System.ArgumentException("Error (NominaDeduccionesDeduccion): El campo Importe debe ser mayor a cero")
                    Else
                        Me.Importe = Importe
                    End If
                End Sub

            End Class

            ''' <summary>
            ''' TotalImpuestosRetenidos is written only when above 0, while VerificarNomina counts
            ''' any value above -1 as declared. Left at -1, it counts as 0 against the sum of the
            ''' "002" lines.
            ''' </summary>
            Public ReadOnly Property TotalImpuestosRetenidos As Double = -1

            ''' <summary>
            ''' TotalOtrasDeducciones follows the same conventions: -1 means undeclared and counts
            ''' as 0, and only positive values reach the XML.
            ''' </summary>
            Public ReadOnly Property TotalOtrasDeducciones As Double = -1

            ''' <summary>
            ''' Slot 0 is created empty and is never filled, because AgregarDeduccion always
            ''' appends after the existing slots. Count therefore reports one more than the
            ''' number of deductions. Every consumer loops from 1 to Count - 1 and reads Count =
            ''' 1 as "no Deduccion lines".
            ''' </summary>
            Private vDeducciones(0) As NominaDeduccionesDeduccion

            ''' <summary>
            ''' Both totals are optional and default to -1, meaning not declared.
            ''' </summary>
            Public Sub New(Optional ByVal TotalOtrasDeducciones As Double = -1, Optional ByVal TotalImpuestosRetenidos As Double = -1)
                ' The -1 marker passes because only values below -1 are refused.
                If TotalOtrasDeducciones < -1 Then
                    Throw New System.ArgumentException("Error (NominaDeducciones): El campo TotalOtrasDeducciones debe ser mayor o igual a cero")
                Else
                    Me.TotalOtrasDeducciones = TotalOtrasDeducciones
                End If

                If TotalImpuestosRetenidos < -1 Then
                    Throw New System.ArgumentException("Error (NominaDeducciones): El campo TotalImpuestosRetenidos debe ser mayor o igual a cero")
                Else
                    Me.TotalImpuestosRetenidos = TotalImpuestosRetenidos
                End If
            End Sub

            ''' <summary>
            ''' Lines keep the order in which they were added, and NominaXML writes them in that
            ''' order.
            ''' </summary>
            Public Sub AgregarDeduccion(ByVal Deduccion As NominaDeduccionesDeduccion)
                If IsNothing(Deduccion) Then
                    Throw New System.ArgumentException("Error (NominaDeducciones): No ha agregado un tipo Deduccion válido")
                Else
                    ' ReDim Preserve grows the array by exactly one slot and keeps the
                    ' existing entries, so the new item lands in the last slot. After two
                    ' additions the array is [Nothing, d1, d2] and Count is 3.
                    ReDim Preserve vDeducciones(vDeducciones.Length)
                    vDeducciones(vDeducciones.Length - 1) = Deduccion
                End If
            End Sub

            ''' <summary>
            ''' NominaXML throws when Count is 1 on an attached Deducciones node, and
            ''' VerificarNomina refuses the same case before the file is built.
            ''' </summary>
            Public ReadOnly Property Count As Integer
                Get
                    ' This includes the empty slot 0, so a freshly created NominaDeducciones
                    ' reports 1, not 0.
                    Return vDeducciones.Length
                End Get
            End Property

            Public ReadOnly Property Value As NominaDeduccionesDeduccion()
                Get
                    ' This returns the internal array itself, with slot 0 (Nothing) included.
                    ' Writes through the returned array change this object.
                    Return vDeducciones
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Every field is optional. A blank value leaves the property empty, and the writer
        ''' then omits the attribute.
        ''' </summary>
        Public Class NominaEmisor

            ''' <summary>
            ''' EntidadSNCF carries OrigenRecurso and an optional MontoRecursoPropio.
            ''' VerificarNomina compares OrigenRecurso with the exact text "IM" and ties
            ''' MontoRecursoPropio to that comparison.
            ''' </summary>
            Public Class NominaEmisorEntidadSNCF

                Public ReadOnly Property MontoRecursoPropio As Double = 0

                Public ReadOnly Property OrigenRecurso As String = ""

                ''' <summary>
                ''' MontoRecursoPropio defaults to 0, which NominaXML leaves out of the XML, and a
                ''' negative amount throws. OrigenRecurso must be non-blank and is stored trimmed.
                ''' </summary>
                Public Sub New(ByVal OrigenRecurso As String, Optional ByVal MontoRecursoPropio As Double = 0)
                    If OrigenRecurso.Trim.Length = 0 Then
                        Throw New System.ArgumentException("Error (NominaEmisorEntidadSNCF): El campo OrigenRecurso debe contener un valor de c_OrigenRecurso")
                    Else
                        Me.OrigenRecurso = OrigenRecurso.Trim
                    End If

                    If MontoRecursoPropio < 0 Then
                        Throw New System.ArgumentException("Error (NominaEmisorEntidadSNCF): El campo MontoRecursoPropio debe ser mayor o igual a cero")
                    Else
                        Me.MontoRecursoPropio = MontoRecursoPropio
                    End If
                End Sub

            End Class

            ''' <summary>
            ''' vent is set True by AgregarEntidadSNCF and returned by Count. NominaXML and
            ''' VerificarNomina test it before reading the EntidadSNCF.
            ''' </summary>
            Private vent As Boolean = False
            ''' <summary>
            ''' The EntidadSNCF property and the Value function both return this field, which is
            ''' Nothing until an EntidadSNCF has been attached.
            ''' </summary>
            Private vEntidadSNCF As NominaEmisorEntidadSNCF = Nothing

            ''' <summary>
            ''' Curp ends up either empty or upper-cased. VerificarNomina demands 18 characters and
            ''' a passing IsCURP when the emitter RFC has 13 characters, and an empty Curp
            ''' otherwise.
            ''' </summary>
            Public ReadOnly Property Curp As String = ""

            Public ReadOnly Property EntidadSNCF As NominaEmisorEntidadSNCF
                Get
                    Return vEntidadSNCF
                End Get
            End Property

            ''' <summary>
            ''' VerificarNomina tests whether RegistroPatronal is empty or not, both against
            ''' TipoContrato and as the trigger for the extra receptor fields.
            ''' </summary>
            Public ReadOnly Property RegistroPatronal As String = ""

            ''' <summary>
            ''' RfcPatronOrigen goes through the same RFC check as the emitter RFC and is stored
            ''' upper-cased. VerificarNomina does not look at it again.
            ''' </summary>
            Public ReadOnly Property RfcPatronOrigen As String = ""

            ''' <summary>
            ''' All three arguments are optional. A blank argument is skipped without a check and
            ''' the property keeps its empty default, which the writer reads as "omit".
            ''' </summary>
            Public Sub New(Optional ByVal Curp As String = "", Optional ByVal RegistroPatronal As String = "", Optional ByVal RfcPatronOrigen As String = "")
                ' Curp is upper-cased here, unlike in NominaReceptor.
                If Curp.Trim.Length > 0 Then
                    If Not catCFDI_String(Curp.Trim.ToUpper, globales.opCATCFDI_String.CURP) Then
                        Throw New System.ArgumentException("Error (NominaEmisor): El campo Curp no tiene un valor válido")
                    Else
                        Me.Curp = Curp.Trim.ToUpper
                    End If
                End If

                If RegistroPatronal.Trim.Length > 0 Then
                    If Not catCFDI_String(RegistroPatronal.Trim, globales.opCATCFDI_String.RegistroPatronal) Then
                        Throw New System.ArgumentException("Error (NominaEmisor): El campo RegistroPatronal solo puede contener 20 caracteres")
                    Else
                        Me.RegistroPatronal = RegistroPatronal.Trim
                    End If
                End If

                If RfcPatronOrigen.Trim.Length > 0 Then
                    If Not catCFDI_String(RfcPatronOrigen.Trim.ToUpper, globales.opCATCFDI_String.RFC) Then
                        Throw New System.ArgumentException("Error (NominaEmisor): El campo RfcPatronOrigen no tiene un valor válido")
                    Else
                        Me.RfcPatronOrigen = RfcPatronOrigen.Trim.ToUpper
                    End If
                End If

            End Sub

            ''' <summary>
            ''' A second call replaces the earlier EntidadSNCF, and vent stays True.
            ''' </summary>
            Public Sub AgregarEntidadSNCF(ByVal EntidadSNCF As NominaEmisorEntidadSNCF)
                If IsNothing(EntidadSNCF) Then
                    Throw New System.ArgumentException("Error (NominaEmisor): No ha agregado un tipo EntidadSNCF válido")
                Else
                    vent = True
                    Me.vEntidadSNCF = EntidadSNCF
                End If
            End Sub

            ''' <summary>
            ''' This returns a Boolean, True once an EntidadSNCF has been attached.
            ''' </summary>
            Public Function Count() As Boolean
                Return vent
            End Function

            ''' <summary>
            ''' Value returns the same object as the EntidadSNCF property.
            ''' </summary>
            Public Function Value() As NominaEmisorEntidadSNCF
                Return vEntidadSNCF
            End Function


        End Class

        ''' <summary>
        ''' NominaIncapacidades has no totals of its own. The sum of its ImporteMonetario values is
        ''' matched separately against each "014" percepción and each "006" deducción.
        ''' </summary>
        Public Class NominaIncapacidades

            ''' <summary>
            ''' One Incapacidad line. DiasIncapacidad must be at least 1, while ImporteMonetario may
            ''' be 0.
            ''' </summary>
            Public Class NominaIncapacidadesIncapacidad

                ''' <summary>
                ''' DiasIncapacidad is written by assigning the Integer to the attribute value,
                ''' which VB converts to decimal text, so 3 becomes "3".
                ''' </summary>
                Public ReadOnly Property DiasIncapacidad As Integer = 0

                ''' <summary>
                ''' ImporteMonetario may be 0. A 0 adds nothing to the sums compared with "014" and
                ''' "006" lines and is left out of the XML.
                ''' </summary>
                Public ReadOnly Property ImporteMonetario As Double = 0

                ''' <summary>
                ''' TipoIncapacidad is only checked for being non-blank and is written as stored.
                ''' </summary>
                Public ReadOnly Property TipoIncapacidad As String = ""

                Public Sub New(ByVal DiasIncapacidad As Integer, ByVal TipoIncapacidad As String, ByVal ImporteMonetario As Double)
                    ' At least one day of disability is required.
                    If DiasIncapacidad < 1 Then
                        Throw New System.ArgumentException("Error (NominaIncapacidadesIncapacidad): El campo DiasIncapacidad debe tener un valor minimo de 1")
                    Else
                        Me.DiasIncapacidad = DiasIncapacidad
                    End If

                    If TipoIncapacidad.Trim.Length = 0 Then
                        Throw New System.ArgumentException("Error (NominaIncapacidadesIncapacidad): El campo TipoIncapacidad debe ser de tipo c_TipoIncapacidad")
                    Else
                        Me.TipoIncapacidad = TipoIncapacidad.Trim
                    End If

                    If ImporteMonetario < 0 Then
                        Throw New System.ArgumentException("Error (NominaIncapacidadesIncapacidad): El campo ImporteMonetario debe ser mayor ó igual a cero")
                    Else
                        Me.ImporteMonetario = ImporteMonetario
                    End If
                End Sub

            End Class

            ''' <summary>
            ''' Same layout as the other line arrays: slot 0 stays Nothing and Count is the
            ''' number of Incapacidad lines plus one.
            ''' </summary>
            Private vIncapacidad(0) As NominaIncapacidadesIncapacidad

            ''' <summary>
            ''' ReDim Preserve grows the array by one slot per call, so the new line lands in the
            ''' last index and earlier lines keep their positions. A Nothing argument throws and
            ''' leaves the array unchanged.
            ''' </summary>
            Public Sub AgregarIncapacidad(ByVal Incapacidad As NominaIncapacidadesIncapacidad)
                If IsNothing(Incapacidad) Then
                    Throw New System.ArgumentException("Error (NominaIncapacidades): No ha agregado un tipo Incapacidad válido")
                Else
                    ReDim Preserve vIncapacidad(vIncapacidad.Length)
                    vIncapacidad(vIncapacidad.Length - 1) = Incapacidad
                End If
            End Sub

            ''' <summary>
            ''' Count includes slot 0, so 1 means no Incapacidad lines. NominaXML and
            ''' VerificarNomina both throw for an attached node in that state.
            ''' </summary>
            Public ReadOnly Property Count As Integer
                Get
                    Return vIncapacidad.Length
                End Get
            End Property

            ''' <summary>
            ''' Value hands out the internal array with slot 0 included, so readers start at index
            ''' 1.
            ''' </summary>
            Public ReadOnly Property Value As NominaIncapacidadesIncapacidad()
                Get
                    Return vIncapacidad
                End Get
            End Property
        End Class

        ''' <summary>
        ''' NominaOtrosPagos holds OtroPago lines only. Their total lives in
        ''' Complemento.TotalOtrosPagos, which must equal their sum.
        ''' </summary>
        Public Class NominaOtrosPagos

            ''' <summary>
            ''' One OtroPago line with at most one SubsidioAlEmpleo and one
            ''' CompensacionSaldosAFavor. TipoOtroPago "002" requires the subsidy and "004" requires
            ''' the compensation; other types are not checked for either.
            ''' </summary>
            Public Class NominaOtrosPagosOtroPago

                ''' <summary>
                ''' Compensation data for a TipoOtroPago "004" line. Beyond the constructor checks,
                ''' VerificarNomina requires SaldoAFavor to be at least RemanenteSalFav and Año to
                ''' be below the receipt year.
                ''' </summary>
                Public Class NominaOtroPagoCompensacionSaldosAFavor

                    ''' <summary>
                    ''' Año is written as integer text. The accepted range runs from 2016 to one
                    ''' less than the year of Comprobante.Fecha.
                    ''' </summary>
                    Public ReadOnly Property Año As Integer = 0

                    ''' <summary>
                    ''' RemanenteSalFav is positive, and its two-decimal rounding may not exceed
                    ''' that of SaldoAFavor.
                    ''' </summary>
                    Public ReadOnly Property RemanenteSalFav As Double = 0

                    ''' <summary>
                    ''' SaldoAFavor may be 0 here, but a 0 saldo against any positive
                    ''' RemanenteSalFav then fails in VerificarNomina.
                    ''' </summary>
                    Public ReadOnly Property SaldoAFavor As Double = 0

                    ''' <summary>
                    ''' Checks run in parameter order, and the first failure throws
                    ''' ArgumentException.
                    ''' </summary>
                    Public Sub New(ByVal SaldoAFavor As Double, ByVal Año As Integer, ByVal RemanenteSalFav As Double)
                        If SaldoAFavor < 0 Then
                            Throw New System.ArgumentException("Error (NominaOtroPagoCompensacionSaldosAFavor): El campo SaldoAFavor debe ser mayor o igual a cero")
                        Else
                            Me.SaldoAFavor = SaldoAFavor
                        End If

                        ' Año must be 2016 or later; the upper bound is checked in
                        ' VerificarNomina against Comprobante.Fecha.
                        If Año < 2016 Then
                            Throw New System.ArgumentException("Error (NominaOtroPagoCompensacionSaldosAFavor): El campo Año debe ser mayor o igual a 2016")
                        Else
                            Me.Año = Año
                        End If

                        ' RemanenteSalFav must be positive, while SaldoAFavor may be 0.
                        ' VerificarNomina later requires SaldoAFavor ≥ RemanenteSalFav.
                        If RemanenteSalFav <= 0 Then
                            Throw New System.ArgumentException("Error (NominaOtroPagoCompensacionSaldosAFavor): El campo RemanenteSalFav debe ser mayor a cero")
                        Else
                            Me.RemanenteSalFav = RemanenteSalFav
                        End If
                    End Sub

                End Class

                ''' <summary>
                ''' SubsidioAlEmpleo for a TipoOtroPago "002" line. VerificarNomina requires
                ''' SubsidioCausado, rounded to two decimals, to be at least the line Importe.
                ''' </summary>
                Public Class NominaOtroPagoSubsidioAlEmpleo

                    Public ReadOnly Property SubsidioCausado As Double = 0

                    ''' <summary>
                    ''' SubsidioCausado must be positive, so 0 throws.
                    ''' </summary>
                    Public Sub New(ByVal SubsidioCausado As Double)
                        If SubsidioCausado <= 0 Then
                            Throw New System.ArgumentException("Error (NominaOtroPagoSubsidioAlEmpleo): El campo SubsidioCausados debe tener un valor mayor a cero")
                        Else
                            Me.SubsidioCausado = SubsidioCausado
                        End If
                    End Sub

                End Class

                ''' <summary>
                ''' vcom and vsub become True when the matching Agregar method runs, and CountAt and
                ''' Count return them.
                ''' </summary>
                Private vcom As Boolean = False
                Private vsub As Boolean = False

                ''' <summary>
                ''' Clave is stored trimmed after the shared Clave check and written unchanged.
                ''' </summary>
                Public ReadOnly Property Clave As String = ""

                Public ReadOnly Property Concepto As String = ""

                ''' <summary>
                ''' Count is True once a SubsidioAlEmpleo has been attached.
                ''' </summary>
                Public ReadOnly Property Count As Boolean
                    Get
                        Return vsub
                    End Get
                End Property

                ''' <summary>
                ''' CountAt is True once a CompensacionSaldosAFavor has been attached.
                ''' </summary>
                Public ReadOnly Property CountAt As Boolean
                    Get
                        Return vcom
                    End Get
                End Property

                Public ReadOnly Property Importe As Double = 0

                ''' <summary>
                ''' TipoOtroPago is matched as exact text in VerificarNomina, so only "002" and
                ''' "004" trigger the extra node checks.
                ''' </summary>
                Public ReadOnly Property TipoOtroPago As String = ""

                ''' <summary>
                ''' Checks run in parameter order, and Importe must be positive.
                ''' </summary>
                Public Sub New(ByVal TipoOtroPago As String, ByVal Clave As String, ByVal Concepto As String, ByVal Importe As Double)
                    If TipoOtroPago.Trim.Length = 0 Then
                        Throw New System.ArgumentException("Error (NominaOtrosPagosOtroPago): El campo TipoOtroPago solo comprende valores de c_TipoOtroPago")
                    Else
                        Me.TipoOtroPago = TipoOtroPago.Trim
                    End If

                    If Not catCFDI_String(Clave.Trim, globales.opCATCFDI_String.Clave) Then
                        Throw New System.ArgumentException("Error (NominaOtrosPagosOtroPago): El campo Clave debe contener como mínimo 3 caracteres y maximo 15")
                    Else
                        Me.Clave = Clave.Trim
                    End If

                    If Not catCFDI_String(Concepto.Trim, globales.opCATCFDI_String.Concepto) Then
                        Throw New System.ArgumentException("Error (NominaOtrosPagosOtroPago): El campo Concepto debe contener como mínimo 1 caracteres y maximo 100")
                    Else
                        Me.Concepto = Concepto.Trim
                    End If

                    If Importe <= 0 Then
                        Throw New System.ArgumentException("Error (NominaOtrosPagosOtroPago): El campo Importe debe ser mayor a cero")
                    Else
                        Me.Importe = Importe
                    End If
                End Sub

                ''' <summary>
                ''' Both fields stay Nothing until attached, and Value and ValueAt return them as
                ''' stored.
                ''' </summary>
                Private vCompensacionSaldosAFavor As NominaOtroPagoCompensacionSaldosAFavor
                Private vSubsidioAlEmpleo As NominaOtroPagoSubsidioAlEmpleo

                ''' <summary>
                ''' A second call replaces the earlier compensation, and vcom stays True.
                ''' </summary>
                Public Sub AgregarCompensacionSaldosAFavor(ByVal CompensacionSaldosAFavor As NominaOtroPagoCompensacionSaldosAFavor)
                    If IsNothing(CompensacionSaldosAFavor) Then
                        Throw New System.ArgumentException("Error (NominaOtrosPagosOtroPago): No ha agregado un tipo AccionesOTitulos válido")
                    Else
                        vcom = True
                        Me.vCompensacionSaldosAFavor = CompensacionSaldosAFavor
                    End If
                End Sub

                ''' <summary>
                ''' A second call replaces the earlier subsidy, and vsub stays True.
                ''' </summary>
                Public Sub AgregarSubsidioAlEmpleo(ByVal SubsidioAlEmpleo As NominaOtroPagoSubsidioAlEmpleo)
                    If IsNothing(SubsidioAlEmpleo) Then
                        Throw New System.ArgumentException("Error (NominaOtrosPagosOtroPago): No ha agregado un tipo SubsidioAlEmpleo válido")
                    Else
                        vsub = True
                        Me.vSubsidioAlEmpleo = SubsidioAlEmpleo
                    End If
                End Sub

                Public ReadOnly Property Value As NominaOtroPagoSubsidioAlEmpleo
                    Get
                        Return vSubsidioAlEmpleo
                    End Get
                End Property

                Public ReadOnly Property ValueAt As NominaOtroPagoCompensacionSaldosAFavor
                    Get
                        Return vCompensacionSaldosAFavor
                    End Get
                End Property


            End Class

            ''' <summary>
            ''' Slot 0 stays Nothing; Count = 1 means no OtroPago was added.
            ''' </summary>
            Private vOtroPago(0) As NominaOtrosPagosOtroPago

            ''' <summary>
            ''' Each call appends one OtroPago after the existing slots. A Nothing argument throws
            ''' and leaves the array as it was.
            ''' </summary>
            Public Sub AgregarOtroPago(ByVal OtroPago As NominaOtrosPagosOtroPago)
                If IsNothing(OtroPago) Then
                    Throw New System.ArgumentException("Error (NominaOtrosPagos): No ha agregado un tipo OtroPago válido")
                Else
                    ReDim Preserve vOtroPago(vOtroPago.Length)
                    vOtroPago(vOtroPago.Length - 1) = OtroPago
                End If
            End Sub

            ''' <summary>
            ''' Count = 1 means the node has no OtroPago lines, and VerificarNomina refuses that
            ''' case for an attached node.
            ''' </summary>
            Public ReadOnly Property Count As Integer
                Get
                    Return vOtroPago.Length
                End Get
            End Property

            ''' <summary>
            ''' Value returns the internal array itself with slot 0 included, so readers start at
            ''' index 1.
            ''' </summary>
            Public ReadOnly Property Value As NominaOtrosPagosOtroPago()
                Get
                    Return vOtroPago
                End Get
            End Property
        End Class

        ''' <summary>
        ''' NominaPercepciones holds the Percepcion lines, two required totals, three optional
        ''' subtotals, and the optional JubilacionPensionRetiro and SeparacionIndemnizacion nodes,
        ''' each of which VerificarNomina ties to the line types.
        ''' </summary>
        Public Class NominaPercepciones

            ''' <summary>
            ''' The properties default to -1, but the constructor defaults to 0 and refuses
            ''' negatives. After construction every amount is therefore 0 or more, and 0 means
            ''' not given.
            ''' </summary>
            Public Class NominaPercepcionesJubilacionPensionRetiro

                ''' <summary>
                ''' IngresoAcumulable and IngresoNoAcumulable are written even when 0, unlike the
                ''' three optional amounts.
                ''' </summary>
                Public ReadOnly Property IngresoAcumulable As Double = 0

                Public ReadOnly Property IngresoNoAcumulable As Double = 0

                ''' <summary>
                ''' MontoDiario, TotalParcialidad and TotalUnaExhibicion decide the "039" and "044"
                ''' rules in VerificarNomina, where a positive value counts as given.
                ''' </summary>
                Public ReadOnly Property MontoDiario As Double = -1

                Public ReadOnly Property TotalParcialidad As Double = -1

                Public ReadOnly Property TotalUnaExhibicion As Double = -1

                ''' <summary>
                ''' Checks run in parameter order, and the first negative amount throws.
                ''' </summary>
                Public Sub New(ByVal IngresoAcumulable As Double, ByVal IngresoNoAcumulable As Double, Optional ByVal TotalUnaExhibicion As Double = 0, Optional ByVal TotalParcialidad As Double = 0, Optional ByVal MontoDiario As Double = 0)
                    If IngresoAcumulable < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesJubilacionPensionRetiro): El campo IngresoAcumulable debe ser mayor o igual a cero")
                    Else
                        Me.IngresoAcumulable = IngresoAcumulable
                    End If

                    If IngresoNoAcumulable < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesJubilacionPensionRetiro): El campo IngresoNoAcumulable debe ser mayor o igual a cero")
                    Else
                        Me.IngresoNoAcumulable = IngresoNoAcumulable
                    End If

                    If TotalUnaExhibicion < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesJubilacionPensionRetiro): El campo TotalUnaExhibicion debe ser mayor o igual a cero")
                    Else
                        Me.TotalUnaExhibicion = TotalUnaExhibicion
                    End If

                    If TotalParcialidad < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesJubilacionPensionRetiro): El campo TotalParcialidad debe ser mayor o igual a cero")
                    Else
                        Me.TotalParcialidad = TotalParcialidad
                    End If

                    If MontoDiario < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesJubilacionPensionRetiro): El campo MontoDiario debe ser mayor o igual a cero")
                    Else
                        Me.MontoDiario = MontoDiario
                    End If
                End Sub

            End Class

            ''' <summary>
            ''' One Percepcion line, with any number of HorasExtra entries and at most one
            ''' AccionesOTitulos. VerificarNomina allows each of them only for one TipoPercepcion.
            ''' </summary>
            Public Class NominaPercepcionesPercepcion

                ''' <summary>
                ''' AccionesOTitulos is accepted only on a "045" line, and a "045" line must have
                ''' one. Both amounts are written whenever it is attached.
                ''' </summary>
                Public Class NominaPercepcionAccionesOTitulos

                    Public ReadOnly Property PrecioAlOtorgarse As Double = 0

                    Public ReadOnly Property ValorMercado As Double = 0

                    ''' <summary>
                    ''' Both amounts must be positive, so 0 throws for either.
                    ''' </summary>
                    Public Sub New(ByVal ValorMercado As Double, ByVal PrecioAlOtorgarse As Double)
                        If ValorMercado <= 0 Then
                            Throw New System.ArgumentException("Error (NominaPercepcionAccionesOTitulos): El campo ValorMercado debe ser mayor a cero")
                        Else
                            Me.ValorMercado = ValorMercado
                        End If

                        If PrecioAlOtorgarse <= 0 Then
                            Throw New System.ArgumentException("Error (NominaPercepcionAccionesOTitulos): El campo PrecioAlOtorgarse debe ser mayor a cero")
                        Else
                            Me.PrecioAlOtorgarse = PrecioAlOtorgarse
                        End If
                    End Sub

                End Class

                ''' <summary>
                ''' HorasExtra entries are required on a "019" line and refused on every other type.
                ''' </summary>
                Public Class NominaPercepcionHorasExtra

                    ''' <summary>
                    ''' Dias and HorasExtra are whole numbers of at least 1, written as integer
                    ''' text.
                    ''' </summary>
                    Public ReadOnly Property Dias As Integer = 0

                    Public ReadOnly Property HorasExtra As Integer = 0

                    Public ReadOnly Property ImportePagado As Double = 0

                    Public ReadOnly Property TipoHoras As String = ""

                    ''' <summary>
                    ''' ImportePagado may be 0 and is written even then.
                    ''' </summary>
                    Public Sub New(ByVal Dias As Integer, ByVal TipoHoras As String, ByVal HorasExtra As Integer, ByVal ImportePagado As Double)
                        If Dias < 1 Then
                            Throw New System.ArgumentException("Error (NominaPercepcionHorasExtras): El campo Dias debe tener un valor minimo de 1")
                        Else
                            Me.Dias = Dias
                        End If

                        If TipoHoras.Trim.Length = 0 Then
                            Throw New System.ArgumentException("Error (NominaPercepcionHorasExtras): El campo TipoHoras debe ser de tipo c_TipoHoras")
                        Else
                            Me.TipoHoras = TipoHoras
                        End If

                        If HorasExtra < 1 Then
                            Throw New System.ArgumentException("Error (NominaPercepcionHorasExtras): El campo HorasExtra debe tener un valor minimo de 1")
                        Else
                            Me.HorasExtra = HorasExtra
                        End If

                        If ImportePagado < 0 Then
                            Throw New System.ArgumentException("Error (NominaPercepcionHorasExtras): El campo ImportePagado debe ser mayor ó igual a cero")
                        Else
                            Me.ImportePagado = ImportePagado
                        End If
                    End Sub

                End Class

                ''' <summary>
                ''' vacc is set by AgregarAccionesOTitulos and returned by CountAt.
                ''' </summary>
                Private vacc As Boolean = False

                Public ReadOnly Property Clave As String = ""

                Public ReadOnly Property Concepto As String = ""

                ''' <summary>
                ''' This includes the empty slot 0, so it is the number of HorasExtra plus one.
                ''' </summary>
                Public ReadOnly Property Count As Integer
                    Get
                        Return vHorasExtra.Length
                    End Get
                End Property

                ''' <summary>
                ''' CountAt is True once AccionesOTitulos has been attached.
                ''' </summary>
                Public ReadOnly Property CountAt As Boolean
                    Get
                        Return vacc
                    End Get
                End Property

                Public ReadOnly Property ImporteExento As Double = 0

                Public ReadOnly Property ImporteGravado As Double = 0

                ''' <summary>
                ''' TipoPercepcion is matched as exact text in VerificarNomina, so "14" does not
                ''' take the "014" branch and is treated as an ordinary line.
                ''' </summary>
                Public ReadOnly Property TipoPercepcion As String = ""

                ''' <summary>
                ''' Either importe may be 0 on its own, but VerificarNomina requires their rounded
                ''' sum to be above 0.
                ''' </summary>
                Public Sub New(ByVal TipoPercepcion As String, ByVal Clave As String, ByVal Concepto As String, ByVal ImporteGravado As Double, ByVal ImporteExento As Double)
                    If TipoPercepcion.Trim.Length = 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesPercepcion): El campo TipoPercepcion solo comprende valores de c_TipoPercepcion")
                    Else
                        Me.TipoPercepcion = TipoPercepcion.Trim
                    End If

                    If Not catCFDI_String(Clave.Trim, globales.opCATCFDI_String.Clave) Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesPercepcion): El campo Clave debe contener como mínimo 3 caracteres y maximo 15")
                    Else
                        Me.Clave = Clave.Trim
                    End If

                    If Not catCFDI_String(Concepto.Trim, globales.opCATCFDI_String.Concepto) Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesPercepcion): El campo Concepto debe contener como mínimo 1 caracteres y maximo 100")
                    Else
                        Me.Concepto = Concepto.Trim
                    End If

                    If ImporteGravado < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesPercepcion): El campo ImporteGravado debe ser igual o mayor a cero")
                    Else
                        Me.ImporteGravado = ImporteGravado
                    End If

                    If ImporteExento < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesPercepcion): El campo ImporteExento debe ser igual o mayor a cero")
                    Else
                        Me.ImporteExento = ImporteExento
                    End If

                End Sub

                ''' <summary>
                ''' vAccionesOTitulos stays Nothing until attached, and ValueAt returns it.
                ''' </summary>
                Private vAccionesOTitulos As NominaPercepcionAccionesOTitulos
                ''' <summary>
                ''' Slot 0 stays Nothing, so Count on this Percepcion is the number of
                ''' HorasExtra plus one.
                ''' </summary>
                Private vHorasExtra(0) As NominaPercepcionHorasExtra

                ''' <summary>
                ''' A second call replaces the earlier AccionesOTitulos, and vacc stays True.
                ''' </summary>
                Public Sub AgregarAccionesOTitulos(ByVal AccionesOTitulos As NominaPercepcionAccionesOTitulos)
                    If IsNothing(AccionesOTitulos) Then
                        Throw New System.ArgumentException("Error (NominaPercepcionHorasExtra): No ha agregado un tipo AccionesOTitulos válido")
                    Else
                        vacc = True
                        Me.vAccionesOTitulos = AccionesOTitulos
                    End If
                End Sub

                ''' <summary>
                ''' Each call appends one HorasExtra after the existing slots, so they are written
                ''' in the order added.
                ''' </summary>
                Public Sub AgregarHorasExtra(ByVal HorasExtra As NominaPercepcionHorasExtra)
                    If IsNothing(HorasExtra) Then
                        Throw New System.ArgumentException("Error (NominaPercepcionHorasExtra): No ha agregado un tipo HorasExtra válido")
                    Else
                        ReDim Preserve vHorasExtra(vHorasExtra.Length)
                        vHorasExtra(vHorasExtra.Length - 1) = HorasExtra
                    End If
                End Sub

                ''' <summary>
                ''' Value returns the internal array with slot 0 included.
                ''' </summary>
                Public ReadOnly Property Value As NominaPercepcionHorasExtra()
                    Get
                        Return vHorasExtra
                    End Get
                End Property

                Public ReadOnly Property ValueAt As NominaPercepcionAccionesOTitulos
                    Get
                        Return vAccionesOTitulos
                    End Get
                End Property

            End Class

            ''' <summary>
            ''' SeparacionIndemnizacion must be attached exactly when the node has "022", "023" or
            ''' "025" lines. All five values are written whenever it is attached.
            ''' </summary>
            Public Class NominaPercepcionesSeparacionIndemnizacion

                Public ReadOnly Property IngresoAcumulable As Double = 0

                Public ReadOnly Property IngresoNoAcumulable As Double = 0

                ''' <summary>
                ''' NumAñosServicio stays within 1 to 75 and is written as integer text.
                ''' </summary>
                Public ReadOnly Property NumAñosServicio As Integer = 0

                Public ReadOnly Property TotalPagado As Double = 0

                Public ReadOnly Property UltimoSueldoMensOrd As Double = 0

                ''' <summary>
                ''' The parameter order differs from the check order. IngresoNoAcumulable is checked
                ''' before IngresoAcumulable, so when both are negative the IngresoNoAcumulable
                ''' message is the one raised.
                ''' </summary>
                Public Sub New(ByVal TotalPagado As Double, ByVal NumAñosServicio As Integer, ByVal UltimoSueldoMensOrd As Double, ByVal IngresoAcumulable As Double, ByVal IngresoNoAcumulable As Double)
                    If TotalPagado < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesSeparacionIndemnizacion): El campo TotalPagado debe ser mayor o igual a cero")
                    Else
                        Me.TotalPagado = TotalPagado
                    End If

                    ' NumAñosServicio must be between 1 and 75, inclusive.
                    If NumAñosServicio < 1 Or NumAñosServicio > 75 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesSeparacionIndemnizacion): El campo NumAñosServicio solo comprende entre 1 y 75")
                    Else
                        Me.NumAñosServicio = NumAñosServicio
                    End If

                    If UltimoSueldoMensOrd < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesSeparacionIndemnizacion): El campo UltimoSueldoMensOrd debe ser mayor o igual a cero")
                    Else
                        Me.UltimoSueldoMensOrd = UltimoSueldoMensOrd
                    End If

                    If IngresoNoAcumulable < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesSeparacionIndemnizacion): El campo IngresoNoAcumulable debe ser mayor o igual a cero")
                    Else
                        Me.IngresoNoAcumulable = IngresoNoAcumulable
                    End If

                    If IngresoAcumulable < 0 Then
                        Throw New System.ArgumentException("Error (NominaPercepcionesSeparacionIndemnizacion): El campo IngresoAcumulable debe ser mayor o igual a cero")
                    Else
                        Me.IngresoAcumulable = IngresoAcumulable
                    End If
                End Sub

            End Class

            ''' <summary>
            ''' TotalExtento is always written, under the attribute name TotalExento, and must equal
            ''' the rounded sum of ImporteExento over all lines.
            ''' </summary>
            Public ReadOnly Property TotalExtento As Double = 0

            ''' <summary>
            ''' TotalGravado is always written and must equal the rounded sum of ImporteGravado over
            ''' all lines.
            ''' </summary>
            Public ReadOnly Property TotalGravado As Double = 0

            ''' <summary>
            ''' This stays -1 unless declared. VerificarNomina requires -1 when there are no "039"
            ''' or "044" lines, and the sum of those lines otherwise.
            ''' </summary>
            Public ReadOnly Property TotalJubilacionPensionRetiro As Double = -1

            ''' <summary>
            ''' This stays -1 unless declared. It must remain -1 without "022", "023" or "025"
            ''' lines, and otherwise equal their sum.
            ''' </summary>
            Public ReadOnly Property TotalSeparacionIndemnizacion As Double = -1

            ''' <summary>
            ''' TotalSueldos must match the lines of all other types whenever those lines sum above
            ''' 0.
            ''' </summary>
            Public ReadOnly Property TotalSueldos As Double = -1

            ''' <summary>
            ''' TotalGravado and TotalExento are required and must be 0 or more. The three
            ''' subtotals are optional, with -1 meaning not declared.
            ''' </summary>
            Public Sub New(ByVal TotalGravado As Double, ByVal TotalExento As Double, Optional ByVal TotalSueldos As Double = -1, Optional ByVal TotalJubilacionPensionRetiro As Double = -1, Optional ByVal TotalSeparacionIndemnizacion As Double = -1)
                If TotalGravado < 0 Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): El campo TotalGravado debe ser mayor o igual a cero")
                Else
                    Me.TotalGravado = TotalGravado
                End If

                If TotalExento < 0 Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): El campo TotalExento debe ser mayor o igual a cero")
                Else
                    Me.TotalExtento = TotalExento
                End If

                If TotalJubilacionPensionRetiro < -1 Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): El campo TotalJubilacionPensionRetiro debe ser mayor o igual a cero")
                Else
                    Me.TotalJubilacionPensionRetiro = TotalJubilacionPensionRetiro
                End If

                If TotalSeparacionIndemnizacion < -1 Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): El campo TotalSeparacionIndemnizacion debe ser mayor o igual a cero")
                Else
                    Me.TotalSeparacionIndemnizacion = TotalSeparacionIndemnizacion
                End If

                If TotalSueldos < -1 Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): El campo TotalSueldos debe ser mayor o igual a cero")
                Else
                    Me.TotalSueldos = TotalSueldos
                End If

            End Sub

            ''' <summary>
            ''' vjub and vsep become True when the matching Agregar method runs, and CountAt and
            ''' CountAt2 return them.
            ''' </summary>
            Private vjub As Boolean = False
            Private vJubilacionPensionRetiro As NominaPercepcionesJubilacionPensionRetiro
            ''' <summary>
            ''' Slot 0 stays Nothing; both the writer and VerificarNomina read Percepcion lines
            ''' from index 1.
            ''' </summary>
            Private vPercepciones(0) As NominaPercepcionesPercepcion
            Private vsep As Boolean = False
            Private vSeparacionIndemnizacion As NominaPercepcionesSeparacionIndemnizacion

            ''' <summary>
            ''' A second call replaces the earlier node, and the flag stays True.
            ''' </summary>
            Public Sub AgregarJubilacionPensionRetiro(ByVal JubilacionPensionRetiro As NominaPercepcionesJubilacionPensionRetiro)
                If IsNothing(JubilacionPensionRetiro) Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): No ha agregado un tipo JubilacionPensionRetiro válido")
                Else
                    vjub = True
                    Me.vJubilacionPensionRetiro = JubilacionPensionRetiro
                End If
            End Sub

            ''' <summary>
            ''' Each call appends one Percepcion after the existing slots, which fixes the order in
            ''' which lines are written and checked.
            ''' </summary>
            Public Sub AgregarPercepcion(ByVal Percepcion As NominaPercepcionesPercepcion)
                If IsNothing(Percepcion) Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): No ha agregado un tipo Percepción válido")
                Else
                    ReDim Preserve vPercepciones(vPercepciones.Length)
                    vPercepciones(vPercepciones.Length - 1) = Percepcion
                End If
            End Sub

            ''' <summary>
            ''' A second call replaces the earlier node, and vsep stays True.
            ''' </summary>
            Public Sub AgregarSeparacionIndemnizacion(ByVal SeparacionIndemnizacion As NominaPercepcionesSeparacionIndemnizacion)
                If IsNothing(SeparacionIndemnizacion) Then
                    Throw New System.ArgumentException("Error (NominaPercepciones): No ha agregado un tipo SeparacionIndemnizacion válido")
                Else
                    vsep = True
                    Me.vSeparacionIndemnizacion = SeparacionIndemnizacion
                End If
            End Sub

            ''' <summary>
            ''' Count includes slot 0, so 1 means no Percepcion lines. NominaXML and VerificarNomina
            ''' both refuse an attached node in that state.
            ''' </summary>
            Public ReadOnly Property Count As Integer
                Get
                    Return vPercepciones.Length
                End Get
            End Property

            ''' <summary>
            ''' CountAt is True once JubilacionPensionRetiro has been attached.
            ''' </summary>
            Public ReadOnly Property CountAt As Boolean
                Get
                    Return vjub
                End Get
            End Property

            ''' <summary>
            ''' CountAt2 is True once SeparacionIndemnizacion has been attached.
            ''' </summary>
            Public ReadOnly Property CountAt2 As Boolean
                Get
                    Return vsep
                End Get
            End Property

            ''' <summary>
            ''' Value returns the internal array itself with slot 0 included.
            ''' </summary>
            Public ReadOnly Property Value As NominaPercepcionesPercepcion()
                Get
                    Return vPercepciones
                End Get
            End Property

            Public ReadOnly Property ValueAt As NominaPercepcionesJubilacionPensionRetiro
                Get
                    Return vJubilacionPensionRetiro
                End Get
            End Property

            Public ReadOnly Property ValueAt2 As NominaPercepcionesSeparacionIndemnizacion
                Get
                    Return vSeparacionIndemnizacion
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The receptor fields needed by VerificarNomina. TipoJornada, RiesgoPuesto and Banco
        ''' are stored without validation.
        ''' </summary>
        Public Class NominaReceptor
            ''' <summary>
            ''' Required values come first, and optional ones default to blank, 0 or 1900-01-01.
            ''' Checks run in parameter order and the first failure throws. Blank optional strings
            ''' skip their check, so only the values actually given have to pass it.
            ''' </summary>
            Public Sub New(ByVal Curp As String, ByVal TipoContrato As String, _
                    ByVal TipoRegimen As String, ByVal Sindicalizado As Boolean, _
                    ByVal NumEmpleado As String, ByVal PeriodicidadPago As String, _
                    ByVal ClaveEntFed As String, _
                    Optional ByVal NumSeguridadSocial As String = "", Optional ByVal FechaInicioRelLaboral As Date = #1/1/1900#, _
                    Optional ByVal Antiguedad As String = "", Optional ByVal TipoJornada As String = "", _
                    Optional ByVal Departamento As String = "", Optional ByVal Puesto As String = "", _
                    Optional ByVal RiesgoPuesto As String = "", Optional ByVal Banco As String = "", _
                    Optional ByVal CuentaBancaria As String = "", Optional ByVal SalarioBaseCotApor As Double = 0, _
                    Optional ByVal SalarioDiarioIntegrado As Double = 0)

                ' Curp is trimmed but not upper-cased, so it is checked and written in the
                ' case supplied.
                If Not catCFDI_String(Curp.Trim, globales.opCATCFDI_String.CURP) Then
                    Throw New System.ArgumentException("Error (NominaReceptor): El campo Curp no tiene un valor válido")
                Else
                    Me.Curp = Curp.Trim
                End If

                ' Catalog codes only need to be non-blank here; numeric form and ranges are
                ' checked in VerificarNomina and when writing.
                If TipoContrato.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (NominaReceptor): El campo TipoContrato solo acepta valores del c_TipoContrato")
                Else
                    Me.TipoContrato = TipoContrato.Trim
                End If

                If TipoRegimen.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (NominaReceptor): El campo TipoRegimen solo acepta valores del c_TipoRegimen")
                Else
                    Me.TipoRegimen = TipoRegimen.Trim
                End If

                ' Sindicalizado is stored as given and later written as "Sí" or "No".
                Me.Sindicalizado = Sindicalizado

                ' NumEmpleado is required and written unchanged.
                If Not catCFDI_String(NumEmpleado.Trim, globales.opCATCFDI_String.NumEmpleado) Then
                    Throw New System.ArgumentException("Error (NominaReceptor): El campo NumEmpleado debe contener minimo un caracter y máximo 15")
                Else
                    Me.NumEmpleado = NumEmpleado.Trim
                End If

                ' PeriodicidadPago is written exactly as stored. VerificarNomina converts it with
                ' CInt only to apply the TipoNomina rule.
                If PeriodicidadPago.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (NominaReceptor): El campo PeriodicidadPago debe contener un valor del c_PeriodicidadPago")
                Else
                    Me.PeriodicidadPago = PeriodicidadPago.Trim
                End If

                ' ClaveEntFed only has to be non-blank and is written as stored.
                If ClaveEntFed.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (NominaReceptor): El campo ClaveEntFed debe contener un valor del c_Estado")
                Else
                    Me.ClaveEntFed = ClaveEntFed.Trim
                End If

                ' NumSeguridadSocial becomes mandatory in VerificarNomina once Nomina.Emisor
                ' carries a RegistroPatronal.
                If NumSeguridadSocial.Trim.Length > 0 Then
                    If Not catCFDI_String(NumSeguridadSocial.Trim, globales.opCATCFDI_String.NumSeguridadSocial) Then
                        Throw New System.ArgumentException("Error (NominaReceptor): El campo NumSeguridadSocial debe contener minimo un caracter y máximo 15")
                    Else
                        Me.NumSeguridadSocial = NumSeguridadSocial.Trim
                    End If
                End If

                ' The default 1900-01-01 means not given; a date on or before it is silently
                ' ignored.
                If FechaInicioRelLaboral > #1/1/1900# Then
                    Me.FechaInicioRelLaboral = FechaInicioRelLaboral
                End If

                ' Antigüedad is only checked against catCFDI_String here. VerificarNomina checks
                ' its P…W or P…Y…M…D shape and compares it with the dates.
                If Antiguedad.Trim.Length > 0 Then
                    If Not catCFDI_String(Antiguedad.Trim, globales.opCATCFDI_String.Antiguedad) Then
                        Throw New System.ArgumentException("Error (NominaReceptor): El campo Antigüedad no cumple con el tipo de valor permitido")
                    Else
                        Me.Antiguedad = Antiguedad.Trim
                    End If
                End If

                ' TipoJornada is stored as given; a non-numeric value fails only when CInt
                ' pads it during XML writing.
                Me.TipoJornada = TipoJornada.Trim

                ' Departamento and Puesto are optional and are written only when non-empty.
                If Departamento.Trim.Length > 0 Then
                    If Not catCFDI_String(Departamento.Trim, globales.opCATCFDI_String.Departamento) Then
                        Throw New System.ArgumentException("Error (NominaReceptor): El campo Departamento debe contener minimo un caracter y máximo 100")
                    Else
                        Me.Departamento = Departamento.Trim
                    End If
                End If

                If Puesto.Trim.Length > 0 Then
                    If Not catCFDI_String(Puesto.Trim, globales.opCATCFDI_String.Puesto) Then
                        Throw New System.ArgumentException("Error (NominaReceptor): El campo Puesto debe contener minimo un caracter y máximo 100")
                    Else
                        Me.Puesto = Puesto.Trim
                    End If
                End If

                ' RiesgoPuesto is stored without checks and written as stored. It becomes
                ' mandatory when Nomina.Emisor carries a RegistroPatronal.
                Me.RiesgoPuesto = RiesgoPuesto.Trim

                ' Banco is stored without checks, but its presence switches the CuentaBancaria
                ' rules in VerificarNomina, and NominaXML pads it to three digits.
                Me.Banco = Banco.Trim

                ' The catCFDI_String check here is independent of the length rules in
                ' VerificarNomina, which depend on whether Banco is given.
                If CuentaBancaria.Trim.Length > 0 Then
                    If Not catCFDI_String(CuentaBancaria.Trim, globales.opCATCFDI_String.CuentaBancaria) Then
                        Throw New System.ArgumentException("Error (NominaReceptor): El campo CuentaBancaria debe contener minimo 10 caracteres y máximo 18")
                    Else
                        Me.CuentaBancaria = CuentaBancaria.Trim
                    End If
                End If

                ' Non-positive salaries are ignored and stay 0. The writer omits 0, and
                ' VerificarNomina treats a 0 SalarioDiarioIntegrado as missing.
                If SalarioBaseCotApor > 0 Then
                    Me.SalarioBaseCotApor = SalarioBaseCotApor
                End If

                If SalarioDiarioIntegrado > 0 Then
                    Me.SalarioDiarioIntegrado = SalarioDiarioIntegrado
                End If

            End Sub

            Public ReadOnly Property Antiguedad As String = ""

            Public ReadOnly Property Banco As String = ""

            Public ReadOnly Property ClaveEntFed As String = ""

            Public ReadOnly Property CuentaBancaria As String = ""

            Public ReadOnly Property Curp As String = ""

            Public ReadOnly Property Departamento As String = ""

            ''' <summary>
            ''' The default 1900-01-01 is the "not given" marker shared by the constructor, the
            ''' writer and the RegistroPatronal checks.
            ''' </summary>
            Public ReadOnly Property FechaInicioRelLaboral As Date = #1/1/1900#

            Public ReadOnly Property NumEmpleado As String = ""

            Public ReadOnly Property NumSeguridadSocial As String = ""

            Public ReadOnly Property PeriodicidadPago As String = ""

            Public ReadOnly Property Puesto As String = ""

            Public ReadOnly Property RiesgoPuesto As String = ""

            Public ReadOnly Property SalarioBaseCotApor As Double = 0

            Public ReadOnly Property SalarioDiarioIntegrado As Double = 0

            Public ReadOnly Property Sindicalizado As Boolean = False

            Public ReadOnly Property TipoContrato As String = ""

            Public ReadOnly Property TipoJornada As String = ""

            Public ReadOnly Property TipoRegimen As String = ""

            ''' <summary>
            ''' SubContratacion lines each pair an RFC with a share of working time. VerificarNomina
            ''' requires the shares of all lines to total 100.
            ''' </summary>
            Public Class NominaReceptorSubContratacion

                ''' <summary>
                ''' RfcLabora goes through the same RFC check as the emitter RFC and is stored
                ''' upper-cased.
                ''' </summary>
                Public Sub New(ByVal RfcLabora As String, ByVal PorcentajeTiempo As Double)
                    If Not catCFDI_String(RfcLabora.Trim.ToUpper, globales.opCATCFDI_String.RFC) Then
                        Throw New System.ArgumentException("Error (NominaReceptorSubContratacion): El campo RfcLabora no corresponde a los parametros de un RFC")
                    Else
                        Me.RfcLabora = RfcLabora.Trim.ToUpper
                    End If

                    ' A PorcentajeTiempo outside (0, 100] is left at 0 without an exception
                    ' and shows up as a short total in VerificarNomina.
                    If PorcentajeTiempo > 0 And PorcentajeTiempo <= 100 Then
                        Me.PorcentajeTiempo = PorcentajeTiempo
                    End If
                End Sub

                ''' <summary>
                ''' PorcentajeTiempo stays 0 unless the argument lay in (0, 100].
                ''' </summary>
                Public ReadOnly Property PorcentajeTiempo As Double = 0

                Public ReadOnly Property RfcLabora As String = ""

            End Class

            ''' <summary>
            ''' Slot 0 stays Nothing; Count &gt; 1 means at least one SubContratacion was added.
            ''' </summary>
            Private vSubContratacion(0) As NominaReceptorSubContratacion

            ''' <summary>
            ''' Each call appends one SubContratacion after the existing slots.
            ''' </summary>
            Public Sub AgregarSubContratacion(ByVal SubContratacion As NominaReceptorSubContratacion)
                If IsNothing(SubContratacion) Then
                    Throw New System.ArgumentException("Error (NominaReceptor): No ha agregado un tipo SubContratacion válido")
                Else
                    ReDim Preserve vSubContratacion(vSubContratacion.Length)
                    vSubContratacion(vSubContratacion.Length - 1) = SubContratacion
                End If
            End Sub

            ''' <summary>
            ''' Count includes slot 0, so a receptor with no SubContratacion lines reports 1.
            ''' </summary>
            Public Function Count() As Integer
                Return vSubContratacion.Length
            End Function

            ''' <summary>
            ''' Value returns the internal array with slot 0 included.
            ''' </summary>
            Public Function Value() As NominaReceptorSubContratacion()
                Return vSubContratacion
            End Function

        End Class

    End Class

    ''' <summary>
    ''' This is the entry point. It checks the certificate and key paths and the password, then
    ''' hands everything to VerificarNomina, which checks, writes, seals and validates. It
    ''' returns True on success; every failure arrives as an exception.
    ''' </summary>
    Public Function CrearNomina(ByVal ArchivoXML As String, ByVal Certificado As String, ByVal LlavePrivadaKey As String, ByVal PasswordLlavePrivadaKey As String, ByVal Comprobante As Comprobante, _
                                ByVal Emisor As Emisor, ByVal Receptor As Receptor, ByVal Complemento As Complemento, Optional CfdiRelacionados As CfdiRelacionados = Nothing, Optional ByVal CrearCadenaOnLine As Boolean = False) As Boolean


        ' The extension test is case-insensitive and has no dot, so any path ending in "cer"
        ' passes, e.g. "Emisor.CER".
        If Not Certificado.Trim.ToLower.EndsWith("cer") Then
            Throw New System.ArgumentException("Error (Nomina): El certificado debe contener una extensión *.cer")
        Else
            ' Existence is tested on the lower-cased path, while the original path is passed
            ' on.
            If Not System.IO.File.Exists(Certificado.Trim.ToLower) Then
                ' File.Exists returns False rather than throwing for a path that cannot be
                ' checked, so such a path also ends in this ArgumentException.
                Throw New System.ArgumentException("Error (Nomina): La ruta del certificado no existe")
            End If
        End If

        ' The key file follows the same rules as the certificate: a case-insensitive "key" ending
        ' and an existence test on the lower-cased path.
        If Not LlavePrivadaKey.Trim.ToLower.EndsWith("key") Then
            Throw New System.ArgumentException("Error (Nomina): La llave privada debe contener una extensión *.key")
        Else
            If Not System.IO.File.Exists(LlavePrivadaKey.Trim.ToLower) Then
                Throw New System.ArgumentException("Error (Nomina): La ruta de la llave privada no existe")
            End If
        End If

        ' Only an empty password is refused here.
        If PasswordLlavePrivadaKey.Length <= 0 Then
            Throw New System.ArgumentException("Error (Nomina): La contraseña de la llave privada no ha sido establecida")
        End If

        ' Everything after the path and password checks happens inside VerificarNomina: the
        ' cross-field checks, then NominaXML, then ValidarCFDI. Any exception from those steps
        ' passes through CrearNomina unchanged.
        VerificarNomina(ArchivoXML, Certificado, LlavePrivadaKey, PasswordLlavePrivadaKey, Complemento, Comprobante, Emisor, Receptor, CfdiRelacionados, CrearCadenaOnLine)

        ' This line is reached only when no step threw, so the function never returns False.
        Return True

    End Function

    ''' <summary>
    ''' This builds the whole document from objects already checked by VerificarNomina, saves
    ''' it, seals it and saves it again.
    ''' </summary>
    Private Sub NominaXML(ByVal ArchivoXML As String, ByVal Certificado As String, ByVal LlavePrivada As String, ByVal Password As String, _
                               ByVal Comprobante As Comprobante, ByVal CfdiRelacionados As CfdiRelacionados, _
                               ByVal Emisor As Emisor, ByVal Receptor As Receptor, ByVal Nomina As Complemento, ByVal Online As Boolean)
        'Este proceso crea el archivo XML

        Try

            ' This switches the calling thread to es-MX, so FormatNumber, Format and CStr use
            ' "." as the decimal separator. The thread keeps this culture after the call
            ' returns.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")

            ' The document is assembled in memory and reaches disk only at the first Save, so an
            ' exception before that point leaves ArchivoXML untouched. Save replaces any existing
            ' file at that path.
            Dim docXML As New XmlDocument
            Dim dclXML As XmlDeclaration

            ' The declaration names UTF-8, and XmlDocument.Save with a file path writes the file
            ' in the encoding given by the declaration.
            dclXML = docXML.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            docXML.AppendChild(dclXML)

            ' Every cfd/3 element below is created with the same "cfdi" prefix and namespace URI
            ' as this root.
            Dim elemComprobante As XmlElement = docXML.CreateElement("cfdi", "Comprobante", "http://www.sat.gob.mx/cfd/3")

            ' The namespace declarations are added as ordinary attributes, so they appear on the
            ' root element in the order they are appended.
            Dim xAttNamespace = docXML.CreateAttribute("xmlns:cfdi")
            Dim xAttInstance = docXML.CreateAttribute("xmlns:xsi")
            ' The attribute is created with the xsi prefix and the XMLSchema-instance URI, so it
            ' is written as xsi:schemaLocation.
            Dim xAttSchema = docXML.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")

            xAttNamespace.Value = "http://www.sat.gob.mx/cfd/3"
            xAttInstance.Value = "http://www.w3.org/2001/XMLSchema-instance"

            ' schemaLocation pairs each namespace with its XSD: first cfd/3, then nomina12.
            Dim xAttSchemaValue As String = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd http://www.sat.gob.mx/nomina12 http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd"
            Dim xAttribNomina = docXML.CreateAttribute("xmlns:nomina12")
            xAttribNomina.Value = "http://www.sat.gob.mx/nomina12"

            ' Attributes appear in the file in append order: xmlns:nomina12, xmlns:cfdi,
            ' xsi:schemaLocation and xmlns:xsi first, then the data attributes from Version
            ' onward.
            elemComprobante.Attributes.Append(xAttribNomina)

            xAttSchema.Value = xAttSchemaValue
            elemComprobante.Attributes.Append(xAttNamespace)
            elemComprobante.Attributes.Append(xAttSchema)
            elemComprobante.Attributes.Append(xAttInstance)

            ' Version is fixed at "3.3" and is not taken from any argument.
            Dim xAttVersion = docXML.CreateAttribute("Version")
            xAttVersion.Value = "3.3"
            elemComprobante.Attributes.Append(xAttVersion)

            Dim xAttSerieLibre = docXML.CreateAttribute("Serie")
            ' Serie and Folio were trimmed and checked by the Comprobante constructor and are
            ' copied here unchanged.
            xAttSerieLibre.Value = Comprobante.Serie
            elemComprobante.Attributes.Append(xAttSerieLibre)

            Dim xAttFolio = docXML.CreateAttribute("Folio")
            xAttFolio.Value = Comprobante.Folio
            elemComprobante.Attributes.Append(xAttFolio)

            Dim xAttFecha = docXML.CreateAttribute("Fecha")
            ' The date is written as local time without a zone offset; the "T" is copied
            ' literally.
            xAttFecha.Value = Format(Comprobante.Fecha, "yyyy-MM-ddTHH:mm:ss")
            elemComprobante.Attributes.Append(xAttFecha)

            ' Sello is created empty on purpose. It must exist before the first save so it can
            ' be found by name and filled once the seal is known.
            Dim xAttSello = docXML.CreateAttribute("Sello")
            xAttSello.Value = ""
            elemComprobante.Attributes.Append(xAttSello)

            Dim xAttForma = docXML.CreateAttribute("FormaPago")
            ' FormaPago, Moneda, TipoDeComprobante, MetodoPago and the receptor UsoCFDI are
            ' fixed for every receipt this class writes, and callers cannot change them.
            xAttForma.Value = "99"
            elemComprobante.Attributes.Append(xAttForma)

            Dim xAttCertificado = docXML.CreateAttribute("NoCertificado")
            ' SerieCert and CertBase64 both receive the certificate path exactly as CrearNomina
            ' received it.
            xAttCertificado.Value = SerieCert(Certificado)
            elemComprobante.Attributes.Append(xAttCertificado)

            Dim xAttBase64 = docXML.CreateAttribute("Certificado")
            xAttBase64.Value = CertBase64(Certificado)
            elemComprobante.Attributes.Append(xAttBase64)

            ' The three local totals are computed once and reused for SubTotal, Descuento, Total
            ' and the Concepto amounts, so all of these attributes share the same figures.
            Dim DeduccionesTotalesNomina As Double
            ' An undeclared total (-1) counts as 0 in SubTotal, Descuento and Total.
            If Nomina.TotalDeducciones > -1 Then
                DeduccionesTotalesNomina = Nomina.TotalDeducciones
            Else
                DeduccionesTotalesNomina = 0
            End If

            ' The same -1-to-0 rule applies to TotalOtrosPagos.
            Dim OtrosPagosTotalesNomina As Double
            If Nomina.TotalOtrosPagos > -1 Then
                OtrosPagosTotalesNomina = Nomina.TotalOtrosPagos
            Else
                OtrosPagosTotalesNomina = 0
            End If

            ' The same -1-to-0 rule applies to TotalPercepciones.
            Dim PercepcionesTotalesNomina As Double
            If Nomina.TotalPercepciones > -1 Then
                PercepcionesTotalesNomina = Nomina.TotalPercepciones
            Else
                PercepcionesTotalesNomina = 0
            End If

            Dim xAttSubTotal = docXML.CreateAttribute("SubTotal")
            ' SubTotal is TotalPercepciones + TotalOtrosPagos with two decimals.
            ' TriState.False drops digit grouping, so 12345.5 is written as "12345.50", not
            ' "12,345.50".
            xAttSubTotal.Value = FormatNumber(PercepcionesTotalesNomina + OtrosPagosTotalesNomina, 2, , , TriState.False)
            elemComprobante.Attributes.Append(xAttSubTotal)

            Dim xAttDescuento = docXML.CreateAttribute("Descuento")
            ' Descuento is TotalDeducciones, or 0.00 when that total is undeclared. The
            ' attribute is always written.
            xAttDescuento.Value = FormatNumber(DeduccionesTotalesNomina, 2, , , TriState.False)
            elemComprobante.Attributes.Append(xAttDescuento)

            Dim xAttMoneda = docXML.CreateAttribute("Moneda")
            xAttMoneda.Value = "MXN"
            elemComprobante.Attributes.Append(xAttMoneda)

            Dim xAttTotal = docXML.CreateAttribute("Total")
            ' Total is SubTotal - Descuento. For example, percepciones 10000, otros pagos 500
            ' and deducciones 1200 give "9300.00".
            xAttTotal.Value = FormatNumber(PercepcionesTotalesNomina + OtrosPagosTotalesNomina - DeduccionesTotalesNomina, 2, , , TriState.False)
            elemComprobante.Attributes.Append(xAttTotal)

            Dim xAttTipoComprobante = docXML.CreateAttribute("TipoDeComprobante")
            xAttTipoComprobante.Value = "N"
            elemComprobante.Attributes.Append(xAttTipoComprobante)

            Dim xAttMetodoPago = docXML.CreateAttribute("MetodoPago")
            xAttMetodoPago.Value = "PUE"
            elemComprobante.Attributes.Append(xAttMetodoPago)

            Dim xAttLugarExpedicion = docXML.CreateAttribute("LugarExpedicion")
            ' CInt followed by "00000" restores leading zeros lost in numeric form, e.g.
            ' "1000" becomes "01000". A value outside the Integer range makes CInt throw, and
            ' that surfaces through the Catch below.
            xAttLugarExpedicion.Value = Format(CInt(Comprobante.LugarExpedicion), "00000")
            elemComprobante.Attributes.Append(xAttLugarExpedicion)

            ' Confirmacion is written only when a non-blank value was given to the Comprobante
            ' constructor.
            If Comprobante.Confirmacion.Length > 0 Then
                Dim xAttConfirma = docXML.CreateAttribute("Confirmacion")
                xAttConfirma.Value = Comprobante.Confirmacion
                elemComprobante.Attributes.Append(xAttConfirma)
            End If

            ' CfdiRelacionados goes after the root attributes and before cfdi:Emisor.
            ' VerificarNomina has already refused an object without UUIDs, so the node written
            ' here has at least one child.
            If Not IsNothing(CfdiRelacionados) Then
                Dim elemCfdiRelacionados As XmlElement = docXML.CreateElement("cfdi", "CfdiRelacionados", "http://www.sat.gob.mx/cfd/3")

                Dim xAttTipo = docXML.CreateAttribute("TipoRelacion")
                ' TipoRelacion is always "04" for every related UUID; the caller supplies only
                ' the UUIDs.
                xAttTipo.Value = "04"

                elemCfdiRelacionados.Attributes.Append(xAttTipo)

                ' This loop starts at 0 because CfdiRelacionados keeps its UUIDs in an
                ' ArrayList with no empty slot, unlike the arrays of the complemento.
                For i As Long = 0 To CfdiRelacionados.Count - 1
                    Dim elemCfdiRelacionado As XmlElement = docXML.CreateElement("cfdi", "CfdiRelacionado", "http://www.sat.gob.mx/cfd/3")
                    Dim xAttUUID As XmlAttribute = docXML.CreateAttribute("UUID")
                    ' The stored UUIDs are already upper-case, so ToUpper leaves them unchanged.
                    xAttUUID.Value = CfdiRelacionados.Value(i).ToUpper
                    elemCfdiRelacionado.Attributes.Append(xAttUUID)
                    elemCfdiRelacionados.AppendChild(elemCfdiRelacionado)
                Next

                elemComprobante.AppendChild(elemCfdiRelacionados)
            End If

            ' The three Emisor attributes are written whatever their values, in the order Rfc,
            ' Nombre, RegimenFiscal.
            Dim elemEmisor As XmlElement = docXML.CreateElement("cfdi", "Emisor", "http://www.sat.gob.mx/cfd/3")
            Dim xAttRfc As XmlAttribute = docXML.CreateAttribute("Rfc")
            Dim xAttNombre As XmlAttribute = docXML.CreateAttribute("Nombre")
            Dim xAttTipoRegimen As XmlAttribute = docXML.CreateAttribute("RegimenFiscal")

            xAttRfc.Value = Emisor.Rfc
            elemEmisor.Attributes.Append(xAttRfc)

            xAttNombre.Value = Emisor.Nombre
            elemEmisor.Attributes.Append(xAttNombre)

            xAttTipoRegimen.Value = Emisor.RegimenFiscal
            elemEmisor.Attributes.Append(xAttTipoRegimen)

            elemComprobante.AppendChild(elemEmisor)

            ' cfdi:Receptor gets Rfc, the fixed UsoCFDI and Nombre, in that order.
            Dim elemReceptor As XmlElement = docXML.CreateElement("cfdi", "Receptor", "http://www.sat.gob.mx/cfd/3")

            Dim xAttRfcRec As XmlAttribute = docXML.CreateAttribute("Rfc")
            xAttRfcRec.Value = Receptor.Rfc
            elemReceptor.Attributes.Append(xAttRfcRec)

            Dim xAttUsoCFDI As XmlAttribute = docXML.CreateAttribute("UsoCFDI")
            xAttUsoCFDI.Value = "P01"
            elemReceptor.Attributes.Append(xAttUsoCFDI)

            Dim xAttNombreRec As XmlAttribute = docXML.CreateAttribute("Nombre")
            xAttNombreRec.Value = Receptor.Nombre
            elemReceptor.Attributes.Append(xAttNombreRec)

            elemComprobante.AppendChild(elemReceptor)

            ' A single Concepto under Conceptos carries the whole payroll amount.
            Dim elemConceptos As XmlElement = docXML.CreateElement("cfdi", "Conceptos", "http://www.sat.gob.mx/cfd/3")
            Dim elemConcepto As XmlElement = docXML.CreateElement("cfdi", "Concepto", "http://www.sat.gob.mx/cfd/3")

            Dim xAttClaveProdServ As XmlAttribute = docXML.CreateAttribute("ClaveProdServ")
            Dim xAttCantidad As XmlAttribute = docXML.CreateAttribute("Cantidad")
            Dim xAttClaveUnidad As XmlAttribute = docXML.CreateAttribute("ClaveUnidad")
            Dim xAttDescConcepto As XmlAttribute = docXML.CreateAttribute("Descripcion")
            Dim xAttValorUnitario As XmlAttribute = docXML.CreateAttribute("ValorUnitario")
            Dim xAttImporteConcepto As XmlAttribute = docXML.CreateAttribute("Importe")

            ' The Concepto Descuento attribute is created and appended even when its value is
            ' 0.00.
            Dim xAttDescuentoConcepto As XmlAttribute = docXML.CreateAttribute("Descuento")

            ' ClaveProdServ, Cantidad, ClaveUnidad and Descripcion are fixed for every
            ' receipt; only the amounts vary.
            xAttClaveProdServ.Value = "84111505"
            elemConcepto.Attributes.Append(xAttClaveProdServ)

            xAttCantidad.Value = "1"
            elemConcepto.Attributes.Append(xAttCantidad)

            xAttClaveUnidad.Value = "ACT"
            elemConcepto.Attributes.Append(xAttClaveUnidad)

            xAttDescConcepto.Value = "Pago de nómina"
            elemConcepto.Attributes.Append(xAttDescConcepto)

            ' The single Concepto repeats the SubTotal as ValorUnitario and Importe with
            ' Cantidad 1, and repeats the comprobante Descuento. The Concepto and Comprobante
            ' amounts therefore always agree.
            xAttValorUnitario.Value = FormatNumber(PercepcionesTotalesNomina + OtrosPagosTotalesNomina, 2, , , TriState.False)
            elemConcepto.Attributes.Append(xAttValorUnitario)

            xAttImporteConcepto.Value = FormatNumber(PercepcionesTotalesNomina + OtrosPagosTotalesNomina, 2, , , TriState.False)
            elemConcepto.Attributes.Append(xAttImporteConcepto)

            xAttDescuentoConcepto.Value = FormatNumber(DeduccionesTotalesNomina, 2, , , TriState.False)
            elemConcepto.Attributes.Append(xAttDescuentoConcepto)

            elemConceptos.AppendChild(elemConcepto)
            elemComprobante.AppendChild(elemConceptos)

            'Nodos del complemento

            Dim elemComponente As XmlElement = docXML.CreateElement("cfdi", "Complemento", "http://www.sat.gob.mx/cfd/3")

            ' nomina12:Nomina is the only child of cfdi:Complemento, which is appended to the root
            ' after Conceptos.
            Dim elemNomina As XmlElement = docXML.CreateElement("nomina12", "Nomina", "http://www.sat.gob.mx/nomina12")

            ' The nomina12 namespace is declared again on this element, even though the root
            ' already declares it.
            Dim xAttNomina = docXML.CreateAttribute("xmlns:nomina12")
            xAttNomina.Value = "http://www.sat.gob.mx/nomina12"
            elemNomina.Attributes.Append(xAttNomina)

            Dim xAttVersionNomina = docXML.CreateAttribute("Version")
            xAttVersionNomina.Value = Nomina.Version
            elemNomina.Attributes.Append(xAttVersionNomina)

            Dim xAttTipoNomina = docXML.CreateAttribute("TipoNomina")
            ' ToString on the enum yields its member name, "O" or "E".
            xAttTipoNomina.Value = Nomina.TipoNomina.ToString
            elemNomina.Attributes.Append(xAttTipoNomina)

            Dim xAttFechaNomina = docXML.CreateAttribute("FechaPago")
            xAttFechaNomina.Value = Format(Nomina.FechaPago, "yyyy-MM-dd")
            elemNomina.Attributes.Append(xAttFechaNomina)

            Dim xAttFechaInicialNomina = docXML.CreateAttribute("FechaInicialPago")
            xAttFechaInicialNomina.Value = Format(Nomina.FechaInicialPago, "yyyy-MM-dd")
            elemNomina.Attributes.Append(xAttFechaInicialNomina)

            Dim xAttFechaFinalNomina = docXML.CreateAttribute("FechaFinalPago")
            xAttFechaFinalNomina.Value = Format(Nomina.FechaFinalPago, "yyyy-MM-dd")
            elemNomina.Attributes.Append(xAttFechaFinalNomina)

            ' For example, 15 is written as "15.000" and 14.5 as "14.500".
            Dim xAttDiasPagadosNomina = docXML.CreateAttribute("NumDiasPagados")
            xAttDiasPagadosNomina.Value = FormatNumber(Nomina.NumDiasPagados, 3, , , TriState.False)
            elemNomina.Attributes.Append(xAttDiasPagadosNomina)

            ' Each complemento total is written only when declared (> -1), so a declared 0 is
            ' still written.
            If Nomina.TotalPercepciones > -1 Then
                Dim xAttPercepcionesTotalesNomina As XmlAttribute = docXML.CreateAttribute("TotalPercepciones")
                ' Complemento amounts pass through ValidarDecimales to become text, unlike the
                ' Comprobante amounts, which use FormatNumber with two decimals.
                xAttPercepcionesTotalesNomina.Value = ValidarDecimales(Nomina.TotalPercepciones)
                elemNomina.Attributes.Append(xAttPercepcionesTotalesNomina)
            End If

            If Nomina.TotalDeducciones > -1 Then
                Dim xAttDeduccionesTotalesNomina As XmlAttribute = docXML.CreateAttribute("TotalDeducciones")
                xAttDeduccionesTotalesNomina.Value = ValidarDecimales(Nomina.TotalDeducciones)
                elemNomina.Attributes.Append(xAttDeduccionesTotalesNomina)
            End If

            If Nomina.TotalOtrosPagos > -1 Then
                Dim xAttOtrosPagosTotalesNomina As XmlAttribute = docXML.CreateAttribute("TotalOtrosPagos")
                xAttOtrosPagosTotalesNomina.Value = ValidarDecimales(Nomina.TotalOtrosPagos)
                elemNomina.Attributes.Append(xAttOtrosPagosTotalesNomina)
            End If

            'Nodos de la nomina

            If Nomina.ExisteEmisor Then

                ' Nomina.Emisor is optional when writing; VerificarNomina already required it
                ' when TipoContrato is 01 to 08.
                Dim elemEmisorNomina As XmlElement = docXML.CreateElement("nomina12", "Emisor", "http://www.sat.gob.mx/nomina12")

                ' Each NominaEmisor attribute appears only when its stored value is non-empty.
                If Nomina.ValorEmisor.Curp.Length > 0 Then
                    Dim xAttCurpEmisorNomina As XmlAttribute = docXML.CreateAttribute("Curp")
                    xAttCurpEmisorNomina.Value = Nomina.ValorEmisor.Curp
                    elemEmisorNomina.Attributes.Append(xAttCurpEmisorNomina)
                End If

                If Nomina.ValorEmisor.RegistroPatronal.Length > 0 Then
                    Dim xAttRegistroPatronalEmisorNomina As XmlAttribute = docXML.CreateAttribute("RegistroPatronal")
                    xAttRegistroPatronalEmisorNomina.Value = Nomina.ValorEmisor.RegistroPatronal
                    elemEmisorNomina.Attributes.Append(xAttRegistroPatronalEmisorNomina)
                End If

                If Nomina.ValorEmisor.RfcPatronOrigen.Length > 0 Then
                    Dim xAttRfcPatronOrigenEmisorNomina As XmlAttribute = docXML.CreateAttribute("RfcPatronOrigen")
                    xAttRfcPatronOrigenEmisorNomina.Value = Nomina.ValorEmisor.RfcPatronOrigen
                    elemEmisorNomina.Attributes.Append(xAttRfcPatronOrigenEmisorNomina)
                End If

                ' Count on NominaEmisor is a Boolean that becomes True once an EntidadSNCF has
                ' been attached.
                If Nomina.ValorEmisor.Count Then
                    Dim elemEntidadSNCFEmisorNomina As XmlElement = docXML.CreateElement("nomina12", "EntidadSNCF", "http://www.sat.gob.mx/nomina12")
                    Dim xAttOrigenRecursoEntidadSNCF As XmlAttribute = docXML.CreateAttribute("OrigenRecurso")
                    xAttOrigenRecursoEntidadSNCF.Value = Nomina.ValorEmisor.Value.OrigenRecurso
                    elemEntidadSNCFEmisorNomina.Attributes.Append(xAttOrigenRecursoEntidadSNCF)

                    ' MontoRecursoPropio is left out when it is 0; VerificarNomina allows a
                    ' positive value only with OrigenRecurso "IM".
                    If Nomina.ValorEmisor.Value.MontoRecursoPropio > 0 Then
                        Dim xAttMontoRecursoPropioEntidadSNCF As XmlAttribute = docXML.CreateAttribute("MontoRecursoPropio")
                        xAttMontoRecursoPropioEntidadSNCF.Value = ValidarDecimales(Nomina.ValorEmisor.Value.MontoRecursoPropio)
                        elemEntidadSNCFEmisorNomina.Attributes.Append(xAttMontoRecursoPropioEntidadSNCF)
                    End If

                    elemEmisorNomina.AppendChild(elemEntidadSNCFEmisorNomina)
                End If

                elemNomina.AppendChild(elemEmisorNomina)

            End If

            ' This is always True for a Complemento built through its constructor, since that
            ' constructor refuses a missing NominaReceptor.
            If Nomina.ExisteReceptor Then

                Dim elemReceptorNomina As XmlElement = docXML.CreateElement("nomina12", "Receptor", "http://www.sat.gob.mx/nomina12")

                ' Curp is written unconditionally, since the NominaReceptor constructor requires a
                ' value that passes the CURP check.
                Dim xAttCurp As XmlAttribute = docXML.CreateAttribute("Curp")
                xAttCurp.Value = Nomina.ValorReceptor.Curp
                elemReceptorNomina.Attributes.Append(xAttCurp)

                If Nomina.ValorReceptor.NumSeguridadSocial.Length > 0 Then
                    Dim xAttNumSeguridadSocial As XmlAttribute = docXML.CreateAttribute("NumSeguridadSocial")
                    xAttNumSeguridadSocial.Value = Nomina.ValorReceptor.NumSeguridadSocial
                    elemReceptorNomina.Attributes.Append(xAttNumSeguridadSocial)
                End If

                ' The 1900-01-01 default marks FechaInicioRelLaboral as not given, and that
                ' default is never written.
                If Nomina.ValorReceptor.FechaInicioRelLaboral > #1/1/1900# Then
                    Dim xAttFechaInicioRelLaboral As XmlAttribute = docXML.CreateAttribute("FechaInicioRelLaboral")
                    xAttFechaInicioRelLaboral.Value = Format(Nomina.ValorReceptor.FechaInicioRelLaboral, "yyyy-MM-dd")
                    elemReceptorNomina.Attributes.Append(xAttFechaInicioRelLaboral)
                End If

                ' The attribute name carries the ü, while the property name is spelled without it.
                If Nomina.ValorReceptor.Antiguedad.Length > 0 Then
                    Dim xAttAntiguedad As XmlAttribute = docXML.CreateAttribute("Antigüedad")
                    xAttAntiguedad.Value = Nomina.ValorReceptor.Antiguedad
                    elemReceptorNomina.Attributes.Append(xAttAntiguedad)
                End If

                ' The NominaReceptor constructor refuses a blank TipoContrato, so this test passes
                ' on every constructed receptor.
                If Nomina.ValorReceptor.TipoContrato.Length > 0 Then
                    Dim xAttTipoContrato As XmlAttribute = docXML.CreateAttribute("TipoContrato")
                    ' CInt with "00" pads numeric codes to two digits, e.g. "1" becomes "01".
                    ' A non-numeric code throws here and reaches the caller through the Catch
                    ' below.
                    xAttTipoContrato.Value = Format(CInt(Nomina.ValorReceptor.TipoContrato), "00")
                    elemReceptorNomina.Attributes.Append(xAttTipoContrato)
                End If

                ' Sindicalizado is written on every receipt, with either value.
                Dim xAttSindicalizado As XmlAttribute = docXML.CreateAttribute("Sindicalizado")
                If Nomina.ValorReceptor.Sindicalizado Then
                    ' The value carries the accented "í"; plain "Si" would be a different
                    ' value.
                    xAttSindicalizado.Value = "Sí"
                Else
                    xAttSindicalizado.Value = "No"
                End If

                elemReceptorNomina.Attributes.Append(xAttSindicalizado)

                If Nomina.ValorReceptor.TipoJornada.Length > 0 Then
                    Dim xAttTipoJornada As XmlAttribute = docXML.CreateAttribute("TipoJornada")
                    ' TipoJornada was stored without validation by NominaReceptor, so this is
                    ' the first point where a non-numeric value fails.
                    xAttTipoJornada.Value = Format(CInt(Nomina.ValorReceptor.TipoJornada), "00")
                    elemReceptorNomina.Attributes.Append(xAttTipoJornada)
                End If

                Dim xAttTipoRegimenNomina As XmlAttribute = docXML.CreateAttribute("TipoRegimen")
                ' TipoRegimen is always written and padded to two digits. VerificarNomina has
                ' already checked its range against TipoContrato.
                xAttTipoRegimenNomina.Value = Format(CInt(Nomina.ValorReceptor.TipoRegimen), "00")
                elemReceptorNomina.Attributes.Append(xAttTipoRegimenNomina)

                ' NumEmpleado is written on every receipt, since the constructor requires it.
                Dim xAttNumEmpleado As XmlAttribute = docXML.CreateAttribute("NumEmpleado")
                xAttNumEmpleado.Value = Nomina.ValorReceptor.NumEmpleado
                elemReceptorNomina.Attributes.Append(xAttNumEmpleado)

                If Nomina.ValorReceptor.Departamento.Length > 0 Then
                    Dim xAttDepartamento As XmlAttribute = docXML.CreateAttribute("Departamento")
                    xAttDepartamento.Value = Nomina.ValorReceptor.Departamento
                    elemReceptorNomina.Attributes.Append(xAttDepartamento)
                End If

                If Nomina.ValorReceptor.Puesto.Length > 0 Then
                    Dim xAttPuesto As XmlAttribute = docXML.CreateAttribute("Puesto")
                    xAttPuesto.Value = Nomina.ValorReceptor.Puesto
                    elemReceptorNomina.Attributes.Append(xAttPuesto)
                End If

                If Nomina.ValorReceptor.RiesgoPuesto.Length > 0 Then
                    Dim xAttRiesgoPuesto As XmlAttribute = docXML.CreateAttribute("RiesgoPuesto")
                    xAttRiesgoPuesto.Value = Nomina.ValorReceptor.RiesgoPuesto
                    elemReceptorNomina.Attributes.Append(xAttRiesgoPuesto)
                End If

                Dim xAttPeriodicidadPago As XmlAttribute = docXML.CreateAttribute("PeriodicidadPago")
                ' PeriodicidadPago is written exactly as supplied, without the padding used
                ' for TipoContrato and TipoRegimen.
                xAttPeriodicidadPago.Value = Nomina.ValorReceptor.PeriodicidadPago
                elemReceptorNomina.Attributes.Append(xAttPeriodicidadPago)

                If Nomina.ValorReceptor.Banco.Length > 0 Then
                    Dim xAttBanco As XmlAttribute = docXML.CreateAttribute("Banco")
                    ' Banco is padded to three digits, e.g. "2" becomes "002". Like
                    ' TipoJornada, it is only tested for being numeric here.
                    xAttBanco.Value = Format(CInt(Nomina.ValorReceptor.Banco), "000")
                    elemReceptorNomina.Attributes.Append(xAttBanco)
                End If

                ' CuentaBancaria is written as stored, without padding.
                If Nomina.ValorReceptor.CuentaBancaria.Length > 0 Then
                    Dim xAttCuentaBancaria As XmlAttribute = docXML.CreateAttribute("CuentaBancaria")
                    xAttCuentaBancaria.Value = Nomina.ValorReceptor.CuentaBancaria
                    elemReceptorNomina.Attributes.Append(xAttCuentaBancaria)
                End If

                ' Salaries are omitted when 0, which is also what a non-positive constructor
                ' argument leaves behind.
                If Nomina.ValorReceptor.SalarioBaseCotApor > 0 Then
                    Dim xAttSalarioBaseCotApor As XmlAttribute = docXML.CreateAttribute("SalarioBaseCotApor")
                    xAttSalarioBaseCotApor.Value = ValidarDecimales(Nomina.ValorReceptor.SalarioBaseCotApor)
                    elemReceptorNomina.Attributes.Append(xAttSalarioBaseCotApor)
                End If

                If Nomina.ValorReceptor.SalarioDiarioIntegrado > 0 Then
                    Dim xAttSalarioDiarioIntegrado As XmlAttribute = docXML.CreateAttribute("SalarioDiarioIntegrado")
                    xAttSalarioDiarioIntegrado.Value = ValidarDecimales(Nomina.ValorReceptor.SalarioDiarioIntegrado)
                    elemReceptorNomina.Attributes.Append(xAttSalarioDiarioIntegrado)
                End If

                ' ClaveEntFed is written on every receipt, exactly as stored.
                Dim xAttClaveEntFed As XmlAttribute = docXML.CreateAttribute("ClaveEntFed")
                xAttClaveEntFed.Value = Nomina.ValorReceptor.ClaveEntFed
                elemReceptorNomina.Attributes.Append(xAttClaveEntFed)

                ' Count includes the empty slot 0, so Count > 1 means at least one
                ' SubContratacion, and the loop starts at 1.
                If Nomina.ValorReceptor.Count > 1 Then
                    For i As Integer = 1 To Nomina.ValorReceptor.Count - 1
                        Dim elemSubcontrataNomina As XmlElement = docXML.CreateElement("nomina12", "SubContratacion", "http://www.sat.gob.mx/nomina12")
                        Dim NomSubContratacion As Complemento.NominaReceptor.NominaReceptorSubContratacion = Nomina.ValorReceptor.Value(i)

                        Dim xAttRfcLabora As XmlAttribute = docXML.CreateAttribute("RfcLabora")
                        xAttRfcLabora.Value = NomSubContratacion.RfcLabora
                        elemSubcontrataNomina.Attributes.Append(xAttRfcLabora)

                        Dim xAttPorcentajeTiempo As XmlAttribute = docXML.CreateAttribute("PorcentajeTiempo")
                        ' PorcentajeTiempo is written with three decimals. A value outside 0
                        ' to 100 was stored as 0 by its constructor.
                        xAttPorcentajeTiempo.Value = FormatNumber(NomSubContratacion.PorcentajeTiempo, 3)
                        elemSubcontrataNomina.Attributes.Append(xAttPorcentajeTiempo)

                        elemReceptorNomina.AppendChild(elemSubcontrataNomina)

                    Next
                End If

                ' Nomina.Receptor is appended after Nomina.Emisor and before Percepciones,
                ' following the order of the If blocks.
                elemNomina.AppendChild(elemReceptorNomina)

            Else
                Throw New System.ArgumentException("Error (Nomina-XML): No se puede generar una Nomina sin el nodo de Receptor en el complemento")
            End If

            ' Percepciones, Deducciones, OtrosPagos and Incapacidades follow in that order, each
            ' only when its flag is set.
            If Nomina.ExistePercepciones Then

                Dim elemPercepcionesNomina As XmlElement = docXML.CreateElement("nomina12", "Percepciones", "http://www.sat.gob.mx/nomina12")

                ' The three subtotals are written only when declared (> -1); TotalGravado and
                ' TotalExento are always written.
                If Nomina.ValorPercepciones.TotalSueldos > -1 Then
                    Dim xAttTotalSueldos As XmlAttribute = docXML.CreateAttribute("TotalSueldos")
                    xAttTotalSueldos.Value = ValidarDecimales(Nomina.ValorPercepciones.TotalSueldos)
                    elemPercepcionesNomina.Attributes.Append(xAttTotalSueldos)
                End If

                If Nomina.ValorPercepciones.TotalSeparacionIndemnizacion > -1 Then
                    Dim xAttSeparacionIndemnizacionNomina As XmlAttribute = docXML.CreateAttribute("TotalSeparacionIndemnizacion")
                    xAttSeparacionIndemnizacionNomina.Value = ValidarDecimales(Nomina.ValorPercepciones.TotalSeparacionIndemnizacion)
                    elemPercepcionesNomina.Attributes.Append(xAttSeparacionIndemnizacionNomina)
                End If

                If Nomina.ValorPercepciones.TotalJubilacionPensionRetiro > -1 Then
                    Dim xAttTotalJubilacionPensionRetiro As XmlAttribute = docXML.CreateAttribute("TotalJubilacionPensionRetiro")
                    xAttTotalJubilacionPensionRetiro.Value = ValidarDecimales(Nomina.ValorPercepciones.TotalJubilacionPensionRetiro)
                    elemPercepcionesNomina.Attributes.Append(xAttTotalJubilacionPensionRetiro)
                End If

                ' TotalGravado is written on every Percepciones node, even when 0.
                Dim xAttTotalGravadoNomina As XmlAttribute = docXML.CreateAttribute("TotalGravado")
                xAttTotalGravadoNomina.Value = ValidarDecimales(Nomina.ValorPercepciones.TotalGravado)
                elemPercepcionesNomina.Attributes.Append(xAttTotalGravadoNomina)

                Dim xAttTotalExentoNomina As XmlAttribute = docXML.CreateAttribute("TotalExento")
                ' TotalExtento holds the TotalExento value passed to the NominaPercepciones
                ' constructor.
                xAttTotalExentoNomina.Value = ValidarDecimales(Nomina.ValorPercepciones.TotalExtento)
                elemPercepcionesNomina.Attributes.Append(xAttTotalExentoNomina)

                ' A Percepciones node without Percepcion lines throws here; VerificarNomina
                ' has already refused the same case.
                If Nomina.ValorPercepciones.Count > 1 Then

                    For i As Integer = 1 To Nomina.ValorPercepciones.Count - 1

                        Dim elemPercepcionNomina As XmlElement = docXML.CreateElement("nomina12", "Percepcion", "http://www.sat.gob.mx/nomina12")
                        Dim PercepcionNomina As Complemento.NominaPercepciones.NominaPercepcionesPercepcion = Nomina.ValorPercepciones.Value(i)

                        Dim xAttTipoPercepcionNomina As XmlAttribute = docXML.CreateAttribute("TipoPercepcion")
                        xAttTipoPercepcionNomina.Value = PercepcionNomina.TipoPercepcion
                        elemPercepcionNomina.Attributes.Append(xAttTipoPercepcionNomina)

                        Dim xAttClaveNomina As XmlAttribute = docXML.CreateAttribute("Clave")
                        xAttClaveNomina.Value = PercepcionNomina.Clave
                        elemPercepcionNomina.Attributes.Append(xAttClaveNomina)

                        Dim xAttConceptoNomina As XmlAttribute = docXML.CreateAttribute("Concepto")
                        xAttConceptoNomina.Value = PercepcionNomina.Concepto
                        elemPercepcionNomina.Attributes.Append(xAttConceptoNomina)

                        Dim xAttImporteGravadoNomina As XmlAttribute = docXML.CreateAttribute("ImporteGravado")
                        xAttImporteGravadoNomina.Value = ValidarDecimales(PercepcionNomina.ImporteGravado)
                        elemPercepcionNomina.Attributes.Append(xAttImporteGravadoNomina)

                        Dim xAttImporteExentoNomina As XmlAttribute = docXML.CreateAttribute("ImporteExento")
                        xAttImporteExentoNomina.Value = ValidarDecimales(PercepcionNomina.ImporteExento)
                        elemPercepcionNomina.Attributes.Append(xAttImporteExentoNomina)

                        ' Percepcion.Count is the HorasExtra array length, including its empty
                        ' slot 0, so > 1 means at least one HorasExtra.
                        If PercepcionNomina.Count > 1 Then

                            For c As Integer = 1 To PercepcionNomina.Count - 1

                                Dim elemHorasExtraNomina As XmlElement = docXML.CreateElement("nomina12", "HorasExtra", "http://www.sat.gob.mx/nomina12")
                                Dim HorasExtra As Complemento.NominaPercepciones.NominaPercepcionesPercepcion.NominaPercepcionHorasExtra = PercepcionNomina.Value(c)

                                Dim xAttDiasNomina As XmlAttribute = docXML.CreateAttribute("Dias")
                                ' The Integer is converted to decimal text by the assignment, so 2
                                ' becomes "2".
                                xAttDiasNomina.Value = HorasExtra.Dias
                                elemHorasExtraNomina.Attributes.Append(xAttDiasNomina)

                                Dim xAttTipoHoras As XmlAttribute = docXML.CreateAttribute("TipoHoras")
                                xAttTipoHoras.Value = HorasExtra.TipoHoras
                                elemHorasExtraNomina.Attributes.Append(xAttTipoHoras)

                                Dim xAttHorasExtraNomina As XmlAttribute = docXML.CreateAttribute("HorasExtra")
                                xAttHorasExtraNomina.Value = HorasExtra.HorasExtra
                                elemHorasExtraNomina.Attributes.Append(xAttHorasExtraNomina)

                                Dim xAttImportePagadoNomina As XmlAttribute = docXML.CreateAttribute("ImportePagado")
                                xAttImportePagadoNomina.Value = ValidarDecimales(HorasExtra.ImportePagado)
                                elemHorasExtraNomina.Attributes.Append(xAttImportePagadoNomina)

                                elemPercepcionNomina.AppendChild(elemHorasExtraNomina)

                            Next

                        End If

                        ' AccionesOTitulos is appended after any HorasExtra children of the same
                        ' Percepcion.
                        If PercepcionNomina.CountAt Then

                            Dim elemAccionesOTitulosNomina As XmlElement = docXML.CreateElement("nomina12", "AccionesOTitulos", "http://www.sat.gob.mx/nomina12")
                            Dim AccionesOTitulosNomina As Complemento.NominaPercepciones.NominaPercepcionesPercepcion.NominaPercepcionAccionesOTitulos = PercepcionNomina.ValueAt

                            Dim xAttValorMercadoAccionesOTitulosNomina As XmlAttribute = docXML.CreateAttribute("ValorMercado")
                            xAttValorMercadoAccionesOTitulosNomina.Value = ValidarDecimales(AccionesOTitulosNomina.ValorMercado)
                            elemAccionesOTitulosNomina.Attributes.Append(xAttValorMercadoAccionesOTitulosNomina)

                            Dim xAttPrecioAlOtorgarseAccionesOTitulosNomina As XmlAttribute = docXML.CreateAttribute("PrecioAlOtorgarse")
                            xAttPrecioAlOtorgarseAccionesOTitulosNomina.Value = ValidarDecimales(AccionesOTitulosNomina.PrecioAlOtorgarse)
                            elemAccionesOTitulosNomina.Attributes.Append(xAttPrecioAlOtorgarseAccionesOTitulosNomina)

                            elemPercepcionNomina.AppendChild(elemAccionesOTitulosNomina)

                        End If

                        elemPercepcionesNomina.AppendChild(elemPercepcionNomina)

                    Next

                Else
                    Throw New System.ArgumentException("Error (Nomina-XML): No se puede generar una Nomina sin un nodo de Percepcion en el complemento")
                End If

                ' JubilacionPensionRetiro and then SeparacionIndemnizacion follow the Percepcion
                ' lines inside Percepciones.
                If Nomina.ValorPercepciones.CountAt Then

                    Dim elemJubilacionPensionRetiroNomina As XmlElement = docXML.CreateElement("nomina12", "JubilacionPensionRetiro", "http://www.sat.gob.mx/nomina12")
                    Dim JubilacionPensionRetiroNomina As Complemento.NominaPercepciones.NominaPercepcionesJubilacionPensionRetiro = Nomina.ValorPercepciones.ValueAt

                    ' Pension amounts are written only when positive. The constructor refuses
                    ' negatives and defaults these amounts to 0, so 0 means "not given".
                    If JubilacionPensionRetiroNomina.TotalUnaExhibicion > 0 Then
                        Dim xAttTotalUnaExhibicion As XmlAttribute = docXML.CreateAttribute("TotalUnaExhibicion")
                        xAttTotalUnaExhibicion.Value = ValidarDecimales(JubilacionPensionRetiroNomina.TotalUnaExhibicion)
                        elemJubilacionPensionRetiroNomina.Attributes.Append(xAttTotalUnaExhibicion)
                    End If

                    If JubilacionPensionRetiroNomina.TotalParcialidad > 0 Then
                        Dim xAttTotalPacialidad As XmlAttribute = docXML.CreateAttribute("TotalParcialidad")
                        xAttTotalPacialidad.Value = ValidarDecimales(JubilacionPensionRetiroNomina.TotalParcialidad)
                        elemJubilacionPensionRetiroNomina.Attributes.Append(xAttTotalPacialidad)
                    End If

                    If JubilacionPensionRetiroNomina.MontoDiario > 0 Then
                        Dim xAttMontoDiario As XmlAttribute = docXML.CreateAttribute("MontoDiario")
                        xAttMontoDiario.Value = ValidarDecimales(JubilacionPensionRetiroNomina.MontoDiario)
                        elemJubilacionPensionRetiroNomina.Attributes.Append(xAttMontoDiario)
                    End If

                    ' IngresoAcumulable and IngresoNoAcumulable are written even when 0.
                    Dim xAttIngresoAcumulable As XmlAttribute = docXML.CreateAttribute("IngresoAcumulable")
                    xAttIngresoAcumulable.Value = ValidarDecimales(JubilacionPensionRetiroNomina.IngresoAcumulable)
                    elemJubilacionPensionRetiroNomina.Attributes.Append(xAttIngresoAcumulable)

                    Dim xAttIngresoNoAcumulable As XmlAttribute = docXML.CreateAttribute("IngresoNoAcumulable")
                    xAttIngresoNoAcumulable.Value = ValidarDecimales(JubilacionPensionRetiroNomina.IngresoNoAcumulable)
                    elemJubilacionPensionRetiroNomina.Attributes.Append(xAttIngresoNoAcumulable)

                    elemPercepcionesNomina.AppendChild(elemJubilacionPensionRetiroNomina)

                End If

                If Nomina.ValorPercepciones.CountAt2 Then

                    Dim elemSeparacionIndemnizacionNomina As XmlElement = docXML.CreateElement("nomina12", "SeparacionIndemnizacion", "http://www.sat.gob.mx/nomina12")
                    Dim SeparacionIndemnizacionNomina As Complemento.NominaPercepciones.NominaPercepcionesSeparacionIndemnizacion = Nomina.ValorPercepciones.ValueAt2

                    Dim xAttTotalPagado As XmlAttribute = docXML.CreateAttribute("TotalPagado")
                    xAttTotalPagado.Value = ValidarDecimales(SeparacionIndemnizacionNomina.TotalPagado)
                    elemSeparacionIndemnizacionNomina.Attributes.Append(xAttTotalPagado)

                    Dim xAttNumAñosServicio As XmlAttribute = docXML.CreateAttribute("NumAñosServicio")
                    ' NumAñosServicio becomes integer text through the assignment.
                    xAttNumAñosServicio.Value = SeparacionIndemnizacionNomina.NumAñosServicio
                    elemSeparacionIndemnizacionNomina.Attributes.Append(xAttNumAñosServicio)

                    Dim xAttUltimoSueldoMensOrd As XmlAttribute = docXML.CreateAttribute("UltimoSueldoMensOrd")
                    xAttUltimoSueldoMensOrd.Value = ValidarDecimales(SeparacionIndemnizacionNomina.UltimoSueldoMensOrd)
                    elemSeparacionIndemnizacionNomina.Attributes.Append(xAttUltimoSueldoMensOrd)

                    Dim xAttIngresoAcumulable As XmlAttribute = docXML.CreateAttribute("IngresoAcumulable")
                    xAttIngresoAcumulable.Value = ValidarDecimales(SeparacionIndemnizacionNomina.IngresoAcumulable)
                    elemSeparacionIndemnizacionNomina.Attributes.Append(xAttIngresoAcumulable)

                    Dim xAttIngresoNoAcumulable As XmlAttribute = docXML.CreateAttribute("IngresoNoAcumulable")
                    xAttIngresoNoAcumulable.Value = ValidarDecimales(SeparacionIndemnizacionNomina.IngresoNoAcumulable)
                    elemSeparacionIndemnizacionNomina.Attributes.Append(xAttIngresoNoAcumulable)

                    elemPercepcionesNomina.AppendChild(elemSeparacionIndemnizacionNomina)

                End If

                elemNomina.AppendChild(elemPercepcionesNomina)

            End If

            If Nomina.ExisteDeducciones Then
                Dim elemDeduccionesNomina As XmlElement = docXML.CreateElement("nomina12", "Deducciones", "http://www.sat.gob.mx/nomina12")

                ' This total is written only when above 0, whereas VerificarNomina treats
                ' anything above -1 as declared. A declared 0 is therefore omitted from the
                ' XML; the same holds for TotalImpuestosRetenidos.
                If Nomina.ValorDeducciones.TotalOtrasDeducciones > 0 Then
                    Dim xAttOtrasDeduccionesTotalesNomina As XmlAttribute = docXML.CreateAttribute("TotalOtrasDeducciones")
                    xAttOtrasDeduccionesTotalesNomina.Value = ValidarDecimales(Nomina.ValorDeducciones.TotalOtrasDeducciones)
                    elemDeduccionesNomina.Attributes.Append(xAttOtrasDeduccionesTotalesNomina)
                End If

                If Nomina.ValorDeducciones.TotalImpuestosRetenidos > 0 Then
                    Dim xAttImpuestosRetenidosTotalesNomina As XmlAttribute = docXML.CreateAttribute("TotalImpuestosRetenidos")
                    xAttImpuestosRetenidosTotalesNomina.Value = ValidarDecimales(Nomina.ValorDeducciones.TotalImpuestosRetenidos)
                    elemDeduccionesNomina.Attributes.Append(xAttImpuestosRetenidosTotalesNomina)
                End If

                ' Lines are read from index 1, skipping the empty slot, and written in the order
                ' they were added.
                If Nomina.ValorDeducciones.Count > 1 Then
                    For i As Integer = 1 To Nomina.ValorDeducciones.Count - 1
                        Dim elemDeduccionNomina As XmlElement = docXML.CreateElement("nomina12", "Deduccion", "http://www.sat.gob.mx/nomina12")
                        Dim DeduccionNomina As Complemento.NominaDeducciones.NominaDeduccionesDeduccion = Nomina.ValorDeducciones.Value(i)

                        Dim xAttTipoDeduccionNomina As XmlAttribute = docXML.CreateAttribute("TipoDeduccion")
                        xAttTipoDeduccionNomina.Value = DeduccionNomina.TipoDeduccion
                        elemDeduccionNomina.Attributes.Append(xAttTipoDeduccionNomina)

                        Dim xAttClaveNomina As XmlAttribute = docXML.CreateAttribute("Clave")
                        xAttClaveNomina.Value = DeduccionNomina.Clave
                        elemDeduccionNomina.Attributes.Append(xAttClaveNomina)

                        Dim xAttConceptoNomina As XmlAttribute = docXML.CreateAttribute("Concepto")
                        xAttConceptoNomina.Value = DeduccionNomina.Concepto
                        elemDeduccionNomina.Attributes.Append(xAttConceptoNomina)

                        Dim xAttImporteNomina As XmlAttribute = docXML.CreateAttribute("Importe")
                        xAttImporteNomina.Value = ValidarDecimales(DeduccionNomina.Importe)
                        elemDeduccionNomina.Attributes.Append(xAttImporteNomina)

                        elemDeduccionesNomina.AppendChild(elemDeduccionNomina)
                    Next
                Else
                    Throw New System.ArgumentException("Error (Nomina-XML): No se puede generar una Nomina sin un nodo de Deduccion en el complemento")
                End If

                elemNomina.AppendChild(elemDeduccionesNomina)

            End If

            ' The OtrosPagos element has no attributes of its own; the total lives on
            ' nomina12:Nomina.
            If Nomina.ExisteOtrosPagos Then
                Dim elemOtrosPagosNomina As XmlElement = docXML.CreateElement("nomina12", "OtrosPagos", "http://www.sat.gob.mx/nomina12")

                If Nomina.ValorOtrosPagos.Count > 1 Then
                    For i As Integer = 1 To Nomina.ValorOtrosPagos.Count - 1
                        Dim elemOtroPagoNomina As XmlElement = docXML.CreateElement("nomina12", "OtroPago", "http://www.sat.gob.mx/nomina12")
                        Dim OtroPagoNomina As Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago = Nomina.ValorOtrosPagos.Value(i)

                        Dim xAttTipoOtroPagoNomina As XmlAttribute = docXML.CreateAttribute("TipoOtroPago")
                        xAttTipoOtroPagoNomina.Value = OtroPagoNomina.TipoOtroPago
                        elemOtroPagoNomina.Attributes.Append(xAttTipoOtroPagoNomina)

                        Dim xAttClaveNomina As XmlAttribute = docXML.CreateAttribute("Clave")
                        xAttClaveNomina.Value = OtroPagoNomina.Clave
                        elemOtroPagoNomina.Attributes.Append(xAttClaveNomina)

                        Dim xAttConceptoNomina As XmlAttribute = docXML.CreateAttribute("Concepto")
                        xAttConceptoNomina.Value = OtroPagoNomina.Concepto
                        elemOtroPagoNomina.Attributes.Append(xAttConceptoNomina)

                        Dim xAttImporteNomina As XmlAttribute = docXML.CreateAttribute("Importe")
                        xAttImporteNomina.Value = ValidarDecimales(OtroPagoNomina.Importe)
                        elemOtroPagoNomina.Attributes.Append(xAttImporteNomina)

                        ' Count on OtroPago is True once a SubsidioAlEmpleo has been attached;
                        ' CountAt plays the same role for CompensacionSaldosAFavor.
                        If OtroPagoNomina.Count Then
                            Dim elemSubsidioAlEmpleoNomina As XmlElement = docXML.CreateElement("nomina12", "SubsidioAlEmpleo", "http://www.sat.gob.mx/nomina12")
                            Dim SubsidioAlEmpleoNomina As Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago.NominaOtroPagoSubsidioAlEmpleo = OtroPagoNomina.Value

                            Dim xAttcausado As XmlAttribute = docXML.CreateAttribute("SubsidioCausado")
                            xAttcausado.Value = ValidarDecimales(SubsidioAlEmpleoNomina.SubsidioCausado)
                            elemSubsidioAlEmpleoNomina.Attributes.Append(xAttcausado)

                            elemOtroPagoNomina.AppendChild(elemSubsidioAlEmpleoNomina)

                        End If

                        ' Within an OtroPago, SubsidioAlEmpleo comes before
                        ' CompensacionSaldosAFavor.
                        If OtroPagoNomina.CountAt Then
                            Dim elemCompensacionSaldosAFavorNomina As XmlElement = docXML.CreateElement("nomina12", "CompensacionSaldosAFavor", "http://www.sat.gob.mx/nomina12")
                            Dim CompensacionSaldosAFavorNomina As Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago.NominaOtroPagoCompensacionSaldosAFavor = OtroPagoNomina.ValueAt

                            Dim xAttsaldoAfavor As XmlAttribute = docXML.CreateAttribute("SaldoAFavor")
                            xAttsaldoAfavor.Value = ValidarDecimales(CompensacionSaldosAFavorNomina.SaldoAFavor)
                            elemCompensacionSaldosAFavorNomina.Attributes.Append(xAttsaldoAfavor)

                            Dim xAttAño As XmlAttribute = docXML.CreateAttribute("Año")
                            ' Año is converted to integer text by the assignment.
                            xAttAño.Value = CompensacionSaldosAFavorNomina.Año
                            elemCompensacionSaldosAFavorNomina.Attributes.Append(xAttAño)

                            Dim xAttRemanenteSalFav As XmlAttribute = docXML.CreateAttribute("RemanenteSalFav")
                            xAttRemanenteSalFav.Value = ValidarDecimales(CompensacionSaldosAFavorNomina.RemanenteSalFav)
                            elemCompensacionSaldosAFavorNomina.Attributes.Append(xAttRemanenteSalFav)

                            elemOtroPagoNomina.AppendChild(elemCompensacionSaldosAFavorNomina)
                        End If

                        elemOtrosPagosNomina.AppendChild(elemOtroPagoNomina)

                    Next
                Else
                    Throw New System.ArgumentException("Error (Nomina-XML): No se puede generar una Nomina sin un nodo de OtroPago en el complemento")
                End If

                elemNomina.AppendChild(elemOtrosPagosNomina)
            End If

            ' Incapacidades is the last section inside nomina12:Nomina.
            If Nomina.ExisteIncapacidades Then
                Dim elemIncapacidadesNomina As XmlElement = docXML.CreateElement("nomina12", "Incapacidades", "http://www.sat.gob.mx/nomina12")

                If Nomina.ValorIncapacidades.Count > 1 Then
                    For i As Integer = 1 To Nomina.ValorIncapacidades.Count - 1
                        Dim elemIncapacidadNomina As XmlElement = docXML.CreateElement("nomina12", "Incapacidad", "http://www.sat.gob.mx/nomina12")
                        Dim incapacidadNomina As Complemento.NominaIncapacidades.NominaIncapacidadesIncapacidad = Nomina.ValorIncapacidades.Value(i)

                        Dim xAttDiasIncapacidadNomina As XmlAttribute = docXML.CreateAttribute("DiasIncapacidad")
                        xAttDiasIncapacidadNomina.Value = incapacidadNomina.DiasIncapacidad
                        elemIncapacidadNomina.Attributes.Append(xAttDiasIncapacidadNomina)

                        Dim xAttTipoIncapacidadNomina As XmlAttribute = docXML.CreateAttribute("TipoIncapacidad")
                        xAttTipoIncapacidadNomina.Value = incapacidadNomina.TipoIncapacidad
                        elemIncapacidadNomina.Attributes.Append(xAttTipoIncapacidadNomina)

                        ' An ImporteMonetario of 0 is left out of the Incapacidad element.
                        If incapacidadNomina.ImporteMonetario > 0 Then
                            Dim xAttImporteMonetarioNomina As XmlAttribute = docXML.CreateAttribute("ImporteMonetario")
                            xAttImporteMonetarioNomina.Value = ValidarDecimales(incapacidadNomina.ImporteMonetario)
                            elemIncapacidadNomina.Attributes.Append(xAttImporteMonetarioNomina)
                        End If

                        elemIncapacidadesNomina.AppendChild(elemIncapacidadNomina)

                    Next
                Else
                    Throw New System.ArgumentException("Error (Nomina-XML): No se puede generar una Nomina sin un nodo de Incapacidad en el complemento")
                End If

                elemNomina.AppendChild(elemIncapacidadesNomina)

            End If

            ' cfdi:Complemento is appended after Conceptos, and the root is added to the
            ' document only after all its children.
            elemComponente.AppendChild(elemNomina)
            elemComprobante.AppendChild(elemComponente)

            ' The root is appended after the declaration, which makes it the DocumentElement that
            ' the seal step reads to find Sello.
            docXML.AppendChild(elemComprobante)
            ' This first save writes the complete document while Sello is still empty, so the
            ' chain built next sees every other attribute in its final form.
            docXML.Save(ArchivoXML)

            ' The seal is computed from the file just saved, not from docXML in memory.
            ' CrearCadenaXSLT reads ArchivoXML, FuncSello signs the resulting chain with the
            ' private key and password, and the result fills the empty Sello placeholder. If
            ' this runs before the first Save, or an attribute changes after it, the seal
            ' covers a different document than the one finally written.
            docXML.DocumentElement.Attributes("Sello").Value = FuncSello(CrearCadenaXSLT(ArchivoXML, Online), LlavePrivada, Password)

            ' The second save rewrites the whole file with the seal in place. If anything
            ' fails between the two saves, the file on disk keeps an empty Sello.
            docXML.Save(ArchivoXML)

        Catch ex As Exception
            ' Every failure while building, saving or sealing reaches the caller as an
            ' ArgumentException with this prefix. This includes the InvalidCastException
            ' thrown by CInt on non-numeric catalog codes. The original exception type and
            ' stack are not kept.
            Throw New System.ArgumentException("Error (Construccion XML): " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' This checks the cross-field rules of the payroll complement before anything is written,
    ''' throwing ArgumentException at the first rule broken. It then builds, seals and validates
    ''' the file. Totals declared as -1 count as 0 throughout. The parameters n, c, em, rec and
    ''' t carry the Complemento, Comprobante, Emisor, Receptor and CfdiRelacionados.
    ''' </summary>
    Private Sub VerificarNomina(ByVal ArchivoXML As String, ByVal Certificado As String, ByVal Llave As String, ByVal Pass As String, _
                                ByVal n As Complemento, ByVal c As Comprobante, ByVal em As Emisor, ByVal rec As Receptor, ByVal t As CfdiRelacionados, ByVal Online As Boolean)

        ' This is the same culture switch as in NominaXML, done here first because the CStr
        ' comparison of PorcentajeTiempo below depends on it. The constructors of the objects
        ' passed in ran earlier, under whatever culture the caller had then.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-MX")

        ' When the license type is "P" or "T", the emitter RFC must equal rfclicencia; other
        ' license types skip this test.
        If (tipolicencia = "P" Or tipolicencia = "T") AndAlso em.Rfc <> rfclicencia Then
            ' tipolicencia and rfclicencia are not parameters, so the test uses their values at
            ' the moment VerificarNomina runs. em.Rfc is already trimmed and upper-cased by the
            ' Emisor constructor.
            Throw New System.ArgumentException("Error (Nomina - Verificación Licencia): El RFC del Emisor no coincide con los permisos de licencia. Contacte a soporte técnico")
        End If

        ' These eight locals start at 0 and receive only declared totals, so the -1 marker never
        ' enters a sum or a comparison.
        Dim valPercepcionTotal As Double = 0
        Dim valOtrosPagosTotal As Double = 0
        Dim valJubilacionTotal As Double = 0
        Dim valSeparacionTotal As Double = 0
        Dim valSueldosTotal As Double = 0
        Dim valDeduccionesTotal As Double = 0
        Dim valOtrasDeduccionesTotal As Double = 0
        Dim valImpuestosRetenidosTotal As Double = 0

        ' The val copies hold each declared total, or 0 for -1, so the sums below can add them
        ' directly.
        If n.TotalPercepciones > -1 Then
            valPercepcionTotal = n.TotalPercepciones
        End If

        If n.TotalOtrosPagos > -1 Then
            valOtrosPagosTotal = n.TotalOtrosPagos
        End If

        If n.TotalDeducciones > -1 Then
            valDeduccionesTotal = n.TotalDeducciones
        End If

        ' Percepciones subtotals are read only when that node exists; otherwise they stay 0.
        If n.ExistePercepciones Then

            If n.ValorPercepciones.TotalJubilacionPensionRetiro > -1 Then
                valJubilacionTotal = n.ValorPercepciones.TotalJubilacionPensionRetiro
            End If

            If n.ValorPercepciones.TotalSeparacionIndemnizacion > -1 Then
                valSeparacionTotal = n.ValorPercepciones.TotalSeparacionIndemnizacion
            End If

            If n.ValorPercepciones.TotalSueldos > -1 Then
                valSueldosTotal = n.ValorPercepciones.TotalSueldos
            End If

        End If

        ' The Deducciones subtotals are read only when that node is attached; otherwise both stay
        ' 0.
        If n.ExisteDeducciones Then

            If n.ValorDeducciones.TotalOtrasDeducciones > -1 Then
                valOtrasDeduccionesTotal = n.ValorDeducciones.TotalOtrasDeducciones
            End If

            If n.ValorDeducciones.TotalImpuestosRetenidos > -1 Then
                valImpuestosRetenidosTotal = n.ValorDeducciones.TotalImpuestosRetenidos
            End If

        End If

        ' Regimen Fiscal
        If em.Rfc.Trim.Length = 13 Then

            ' Persona física

            If em.RegimenFiscal.Trim.Length = 0 Then
                ' This branch is taken when the emitter RFC has 13 characters; any other
                ' length goes to the persona moral branch. Both branches require only a
                ' non-blank RegimenFiscal.
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Regimen del nodo Comprobante.Emisor.RegimenFiscal no tiene un valor del catálogo para Personas Físicas")
            End If

            If n.ExisteEmisor Then
                ' With a 13-character RFC, a present Nomina.Emisor must carry an 18-character
                ' Curp that also passes IsCURP. Without a Nomina.Emisor, no Curp is required.
                If n.ValorEmisor.Curp.Trim.Length <> 18 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Curp del nodo Nomina.Emisor debe estar declarado en caso de persona física")
                Else
                    If Not IsCURP(n.ValorEmisor.Curp) Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Curp del nodo Nomina.Emisor no cumple con el requisito. Verifique su escritura")
                    End If
                End If

            End If

        Else

            ' Persona moral

            If em.RegimenFiscal.Trim.Length = 0 Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Regimen del nodo Comprobante.Emisor.RegimenFiscal no tiene un valor del catálogo para Persona Moral")
            End If

            If n.ExisteEmisor Then
                ' With any other RFC length, Nomina.Emisor must not carry a Curp.
                If n.ValorEmisor.Curp.Trim.Length <> 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Curp del nodo Nomina.Emisor no debe estar declarado en caso de persona moral")
                End If

            End If

        End If

        ' total de percepciones -----------------------
        If n.TotalPercepciones = -1 And n.TotalOtrosPagos = -1 Then
            ' At least one of TotalPercepciones and TotalOtrosPagos must be declared; both
            ' left at -1 throws.
            Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalPercepcion ó TotalOtrosPagos del nodo Nomina deben estar declarados.")
        End If

        ' Periodicidad de pago
        If n.TipoNomina = Complemento.opTipoNomina.O Then
            ' For ordinary payroll (O), PeriodicidadPago must convert to an Integer no greater
            ' than 10. The Catch also catches the Throw inside the Try, so every failure ends
            ' with the same message.
            Try
                ' CInt("04") is 4 and passes, while "99" fails. Text that does not convert throws
                ' InvalidCastException, which the Catch below turns into the same message.
                If CInt(n.ValorReceptor.PeriodicidadPago) > 10 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo PeriodicidadPago del nodo Nomina.Receptor debe contener valores del 01 al 09. Verifique el catálogo del SAT")
                End If
            Catch ex As Exception
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo PeriodicidadPago del nodo Nomina.Receptor debe contener valores del 01 al 09. Verifique el catálogo del SAT")
            End Try
        Else
            ' For extraordinary payroll (E), PeriodicidadPago must convert to exactly 99.
            Try
                ' "99" and "099" both convert to 99 and pass, while "04" fails.
                If CInt(n.ValorReceptor.PeriodicidadPago) <> 99 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo PeriodicidadPago del nodo Nomina.Receptor solo debe contener valor 99. Verifique el catálogo del SAT")
                End If
            Catch ex As Exception
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo PeriodicidadPago del nodo Nomina.Receptor solo debe contener valor 99. Verifique el catálogo del SAT")
            End Try
        End If

        ' FechaInicialNomina --------------------------------------------------------------------
        If n.FechaInicialPago > n.FechaFinalPago Then
            ' Equal start and end dates are accepted.
            Throw New System.ArgumentException("Error (Nomina - Verificación): El campo FechaInicialPago del nodo Nomina no puede ser mayor al campo FechaFinalPago")
        ElseIf n.FechaFinalPago < n.FechaInicialPago Then
            Throw New System.ArgumentException("Error (Nomina - Verificación): El campo FechaFinalPago del nodo Nomina no puede ser menor al campo FechaInicialPago")
        End If

        ' TotalPercepciones -----------------------------------------------------------------
        If Not n.ExistePercepciones Then
            ' Without a Percepciones node, TotalPercepciones must stay at -1. Round(-1, 2) is
            ' still -1 and passes.
            If Round(n.TotalPercepciones, 2) > -1 Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalPercepciones del nodo Nomina no puede ser declarado si no existe Nodo Percepciones")
            End If
        End If

        If n.ExistePercepciones Then
            ' TotalPercepciones must equal TotalSueldos + TotalSeparacionIndemnizacion +
            ' TotalJubilacionPensionRetiro, each side rounded to two decimals and undeclared
            ' parts counted as 0. For example, 8000 + 0 + 1500 requires TotalPercepciones
            ' 9500.00. The paired > and < tests amount to an inequality test on the rounded
            ' values.
            If Round(valPercepcionTotal, 2) > Round(valJubilacionTotal + valSeparacionTotal + valSueldosTotal, 2) _
                Or Round(valPercepcionTotal, 2) < Round(valJubilacionTotal + valSeparacionTotal + valSueldosTotal, 2) Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalPercepciones del nodo Nomina debe ser igual a la suma de TotalJubilacionPensionRetiro, TotalSeparacionIndemnizacion y TotalSueldos")
            End If
        End If

        ' TotalDeducciones -------------------------------------------------------------
        If Not n.ExisteDeducciones Then
            ' Without a Deducciones node, TotalDeducciones must stay at -1.
            If Round(n.TotalDeducciones, 2) > -1 Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalDeducciones del nodo Nomina no puede ser declarado si no existe Nodo Deducciones")
            End If
        End If

        If n.ExisteDeducciones Then
            ' TotalDeducciones must equal TotalOtrasDeducciones + TotalImpuestosRetenidos,
            ' rounded the same way; for example, 300 + 1200 requires 1500.00.
            If Round(valDeduccionesTotal, 2) > Round(valOtrasDeduccionesTotal + valImpuestosRetenidosTotal, 2) _
                Or Round(valDeduccionesTotal, 2) < Round(valOtrasDeduccionesTotal + valImpuestosRetenidosTotal, 2) Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalDeducciones del nodo Nomina debe ser igual a la suma de TotalOtrasDeducciones y TotalImpuestosRetenidos")
            End If
        End If

        ' TotalOtrosPagos --------------------------------------------------------------
        If Not n.ExisteOtrosPagos Then
            ' Without an OtrosPagos node, TotalOtrosPagos must stay at -1.
            If Round(n.TotalOtrosPagos, 2) > -1 Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalotrosPagos del nodo Nomina no puede ser declarado si no existe Nodo OtrosPagos")
            End If
        ElseIf n.ValorOtrosPagos.Count = 1 Then
            ' An attached OtrosPagos node whose Count is 1 has no OtroPago lines and is refused
            ' here, before any totals are compared.
            Throw New System.ArgumentException("Error (Nomina - Verificación): Deben existir nodos OtroPago en caso de declarar nodo OtrosPagos")
        End If

        ' Registro patronal debe de estar declarado si contrato está entre '01' y '08'
        If CInt(n.ValorReceptor.TipoContrato) >= 1 And CInt(n.ValorReceptor.TipoContrato) <= 8 Then

            ' For TipoContrato 01 to 08, Nomina.Emisor must exist and carry a
            ' RegistroPatronal. TipoContrato goes through CInt here outside any Try, so a
            ' non-numeric value leaves as an InvalidCastException rather than an
            ' ArgumentException.
            If Not n.ExisteEmisor Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo Nomina.Emisor no existe y debe ser declarado")
            End If

            ' This is reached only after the ExisteEmisor test above, so ValorEmisor is not
            ' Nothing here. RegistroPatronal was stored trimmed, so a blank value has length 0.
            If n.ValorEmisor.RegistroPatronal.Trim.Length = 0 Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo RegistroPatronal debe ser declarado en caso de que el campo TipoContrato tenga valor entre '01' y '08'")
            End If
        End If

        ' Above 08, RegistroPatronal must be absent whenever Nomina.Emisor exists.
        If CInt(n.ValorReceptor.TipoContrato) > 8 Then
            If n.ExisteEmisor Then
                If n.ValorEmisor.RegistroPatronal.Trim.Length > 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo RegistroPatronal del nodo Nomina.Emisor no debe ser declarado en caso de que el campo TipoContrato tenga valores diferentes entre '01' y '08'")
                End If
            End If
        End If

        ' Every check in this block needs Nomina.Emisor, so a receipt without one skips both the
        ' RegistroPatronal requirements and the EntidadSNCF rules.
        If n.ExisteEmisor Then
            If n.ValorEmisor.RegistroPatronal.Trim.Length > 0 Then

                ' A RegistroPatronal requires, on the receptor, NumSeguridadSocial, a
                ' FechaInicioRelLaboral other than the 1900-01-01 default, Antiguedad,
                ' RiesgoPuesto and a non-zero SalarioDiarioIntegrado.
                If n.ValorReceptor.NumSeguridadSocial.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo NumSeguridadSocial del nodo Nomina.Receptor debe ser declarado en caso de tener asignado un valor en RegistroPatronal")
                End If

                ' FechaInicioRelLaboral equals the default exactly when no later date was given,
                ' because the constructor stores only dates after it.
                If n.ValorReceptor.FechaInicioRelLaboral = #1/1/1900# Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo FechaInicioRelLaboral del nodo Nomina.Receptor debe ser declarado en caso de tener asignado un valor en RegistroPatronal")
                End If

                If n.ValorReceptor.Antiguedad.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor debe ser declarado en caso de tener asignado un valor en RegistroPatronal")
                End If

                If n.ValorReceptor.RiesgoPuesto.Trim.Length = 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo RiesgoPuesto del nodo Nomina.Receptor debe ser declarado en caso de tener asignado un valor en RegistroPatronal")
                End If

                If n.ValorReceptor.SalarioDiarioIntegrado = 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo SalarioDiarioIntegrado del nodo Nomina.Receptor debe ser declarado en caso de tener asignado un valor en RegistroPatronal")
                End If

            End If

            ' Count on NominaEmisor is the EntidadSNCF flag, so this block runs only when an
            ' EntidadSNCF was attached.
            If n.ValorEmisor.Count Then
                Dim EmisorNomina As Complemento.NominaEmisor.NominaEmisorEntidadSNCF = n.ValorEmisor.Value
                ' OrigenRecurso "IM" requires a positive MontoRecursoPropio; any other origin
                ' must leave it at 0.
                If EmisorNomina.OrigenRecurso.Trim = "IM" And EmisorNomina.MontoRecursoPropio <= 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo MontoRecursoPropio del nodo Nomina.Emisor.EntidadSNCF debe existir o ser mayor a cero cuando el campo OrigenRecurso tenga valor 'IM'")
                End If

                ' Comparison binds tighter than Not, and Not binds tighter than And, so this reads
                ' (Not (OrigenRecurso = "IM")) And (MontoRecursoPropio > 0).
                If Not EmisorNomina.OrigenRecurso.Trim = "IM" And EmisorNomina.MontoRecursoPropio > 0 Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo MontoRecursoPropio del nodo Nomina.Emisor.EntidadSNCF no debe existir cuando el campo OrigenRecurso tenga valor diferente a 'IM'")
                End If

                ' MontoRecursoPropio may not exceed TotalPercepciones + TotalOtrosPagos
                ' rounded to two decimals; for example, 9000 + 500 allows at most 9500.
                If EmisorNomina.MontoRecursoPropio > Round(valPercepcionTotal + valOtrosPagosTotal, 2) Then
                    ' Only the sum is rounded, while MontoRecursoPropio is compared as stored:
                    ' 9500.004 against a sum of 9500 throws.
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo MontoRecursoPropio del nodo Nomina.Emisor.EntidadSNCF no debe ser mayor a la suma de los campos TotalPercepciones y TotalOtrosPagos")
                End If

            End If
        End If

        ' FechaInicioRelLaboral -----------------------------------------------------------------

        If n.ValorReceptor.FechaInicioRelLaboral > n.FechaFinalPago Then

            ' An unset FechaInicioRelLaboral (1900-01-01) always passes this test.
            Throw New System.ArgumentException("Error (Nomina - Verificación): El campo FechaInicioRelLaboral del nodo Nomina.Receptor no debe ser mayor al campo FechaFinalPago")

        End If

        ' A blank Antigüedad skips every check in this block.
        If n.ValorReceptor.Antiguedad.Trim.Length > 0 Then

            ' Antigüedad has two accepted shapes: P followed by weeks and W, or P with
            ' optional years Y and months M followed by days D.
            If Not n.ValorReceptor.Antiguedad.Trim.StartsWith("P") Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor debe comenzar con la letra 'P', seguido del metodo seleccionado para representar el tiempo de antigüedad")
            Else
                ' Antigüedad was stored trimmed, so the EndsWith tests see the same text as the
                ' trimmed StartsWith test.
                If n.ValorReceptor.Antiguedad.EndsWith("W") Then

                    ' The pattern admits P0W to P9999W, or years 1 to 99, months 1 to 12 and
                    ' days 0 to 31, where years may appear only together with months.
                    Dim re As String = "P(([1-9][0-9]{0,3})|[0])W|P(([1-9][0-9]?Y)?([1-9]|1[012])M)?([0]|[1-9]|[12][0-9]|3[01])D"

                    ' Regex.IsMatch succeeds when the pattern occurs anywhere in the text, since
                    ' the pattern has no ^ or $ anchors.
                    If Not System.Text.RegularExpressions.Regex.IsMatch(n.ValorReceptor.Antiguedad.Trim, re) Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor no cumple con el requisito del valor P[Semanas]W")
                    Else
                        ' The weeks may not exceed (days from FechaInicioRelLaboral to
                        ' FechaFinalPago + 1) / 7. CInt rounds that quotient to the nearest
                        ' integer, halves to even, rather than truncating. For example, 17
                        ' days give 18 / 7 ≈ 2.57, which allows up to P3W.
                        If CInt(n.ValorReceptor.Antiguedad.Replace("P", "").Replace("W", "")) > CInt(((DateDiff(DateInterval.Day, n.ValorReceptor.FechaInicioRelLaboral, n.FechaFinalPago, FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1) / 7)) Then
                            Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor debe ser menor o igual al cociente de (la suma del número de días transcurridos entre la FechaInicioRelLaboral y la FechaFinalPago más uno) dividido entre siete")
                        End If
                    End If
                ElseIf n.ValorReceptor.Antiguedad.EndsWith("D") Or n.ValorReceptor.Antiguedad.EndsWith("M") Or n.ValorReceptor.Antiguedad.EndsWith("Y") Then

                    Dim re As String = "P(([1-9][0-9]{0,3})|[0])W|P(([1-9][0-9]?Y)?([1-9]|1[012])M)?([0]|[1-9]|[12][0-9]|3[01])D"

                    If Not System.Text.RegularExpressions.Regex.IsMatch(n.ValorReceptor.Antiguedad.Trim, re) Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor no cumple con el requisito del formato P[Años]Y[Meses]M[Días]")
                    Else
                        ' Y and M become "-" while P and D are dropped. So "P1Y2M3D" splits
                        ' into {1, 2, 3}, "P2M3D" into {2, 3} and "P3D" into {3}, and the
                        ' element count tells which units were given.
                        Dim pos() As String = Split(n.ValorReceptor.Antiguedad.Trim.Replace("P", "").Replace("Y", "-").Replace("M", "-").Replace("D", ""), "-")
                        ' Three elements means years, months and days were all given.
                        If pos.Length = 3 Then
                            ' This steps back from FechaFinalPago by years, then months, then
                            ' days. The stated seniority fits only if the resulting date is
                            ' not before FechaInicioRelLaboral. For example, a final pay date
                            ' of 2024-03-31 with P1Y2M3D gives 2023-01-28, so the relationship
                            ' must have started on or before that day. AddMonths clamps to the
                            ' month end, e.g. 2024-03-31 minus one month is 2024-02-29.
                            Dim Fecha As Date = n.FechaFinalPago
                            Fecha = Fecha.AddYears(CInt(pos(0)) * -1)
                            Fecha = Fecha.AddMonths(CInt(pos(1)) * -1)
                            Fecha = Fecha.AddDays(CInt(pos(2)) * -1)
                            If Fecha < n.ValorReceptor.FechaInicioRelLaboral Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor  debe corresponder con el número de años, meses y días transcurridos entre la FechaInicioRelLaboral y la FechaFinalPago")
                            End If
                        ElseIf pos.Length = 2 Then
                            ' Months and days only. For example, "P2M3D" against 2024-03-31 steps
                            ' back to 2024-01-31 and then to 2024-01-28.
                            Dim Fecha As Date = n.FechaFinalPago
                            Fecha = Fecha.AddMonths(CInt(pos(0)) * -1)
                            Fecha = Fecha.AddDays(CInt(pos(1)) * -1)
                            If Fecha < n.ValorReceptor.FechaInicioRelLaboral Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor debe corresponder con el número de meses y días transcurridos entre la FechaInicioRelLaboral y la FechaFinalPago")
                            End If
                        ElseIf pos.Length = 1 Then
                            ' Days only. For example, "P10D" against 2024-03-31 gives 2024-03-21.
                            Dim Fecha As Date = n.FechaFinalPago
                            Fecha = Fecha.AddDays(CInt(pos(0)) * -1)
                            If Fecha < n.ValorReceptor.FechaInicioRelLaboral Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor debe corresponder con el número de días transcurridos entre la FechaInicioRelLaboral y la FechaFinalPago")
                            End If
                        Else
                            ' Any other element count after the split is refused.
                            Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor no cumple con el formato")
                        End If
                    End If
                Else
                    ' Values ending in anything other than W, D, M or Y arrive here.
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Antigüedad del nodo Nomina.Receptor debe terminar con la letra 'W' o 'D' segun el metodo elegido para representar el tiempo de antigüedad")
                End If
            End If
        End If

        ' TipoRegimen ----------------------------------------------------------------------------------------------------

        If CInt(n.ValorReceptor.TipoContrato) >= 1 And CInt(n.ValorReceptor.TipoContrato) <= 8 Then
            ' For TipoContrato 01 to 08, TipoRegimen is compared as text, so only the exact
            ' strings "02", "03" or "04" pass. "2" fails here even though the XML writer would
            ' pad it.
            If n.ValorReceptor.TipoRegimen <> "02" And n.ValorReceptor.TipoRegimen <> "03" And n.ValorReceptor.TipoRegimen <> "04" Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TipoRegimen del nodo Nomina.Receptor debe tener valores '02', '03' o '04' cuando el TipoContrato se encuentra entre los valores '01' y '08'")
            End If
        Else
            ' For other contracts, TipoRegimen must convert to an Integer from 5 to 99.
            If CInt(n.ValorReceptor.TipoRegimen) < 5 Or CInt(n.ValorReceptor.TipoRegimen) > 99 Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TipoRegimen del nodo Nomina.Receptor debe tener valores entre '05' y '99' cuando el TipoContrato se encuentra entre los valores '09' ó superior")
            End If
        End If

        ' Banco y cuenta bancaria ----------------------------------------------------------------------------------------------------

        If n.ValorReceptor.Banco.Trim.Length > 0 Then

            ' With a Banco declared, CuentaBancaria must be numeric. IsNumeric returns False
            ' for an empty string, so a bank without an account throws. The accepted lengths
            ' are 10, 11 and 16 digits, and 18 digits is refused.
            If IsNumeric(n.ValorReceptor.CuentaBancaria.Trim) Then

                ' With a Banco, a numeric account of 18 digits is tested first so that it gets its
                ' own message; the other lengths are tested after it.
                If n.ValorReceptor.CuentaBancaria.Trim.Length = 18 Then

                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo CuentaBancaria del nodo Nomina.Receptor no debe existir cuando se trate de una CLABE (18 dígitos)")

                ElseIf n.ValorReceptor.CuentaBancaria.Trim.Length <> 10 And n.ValorReceptor.CuentaBancaria.Trim.Length <> 11 And n.ValorReceptor.CuentaBancaria.Trim.Length <> 16 Then

                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo CuentaBancaria del nodo Nomina.Receptor solo acepta valores con 10, 11, 16 y 18 dígitos")

                End If

            Else
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo CuentaBancaria del nodo Nomina.Receptor debe ser de tipo numérico")
            End If

        Else
            ' Without a Banco, an account, if given, must be an 18-digit number that passes
            ' ChecarCLABE.
            If n.ValorReceptor.CuentaBancaria.Trim.Length <> 0 Then

                If IsNumeric(n.ValorReceptor.CuentaBancaria.Trim) Then

                    If n.ValorReceptor.CuentaBancaria.Trim.Length <> 18 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo CuentaBancaria del nodo Nomina.Receptor debe contener 18 dígitos cuando el campo Banco no se ha declarado")
                    Else

                        ' ChecarCLABE decides on the trimmed 18-digit text, and a False result
                        ' throws.
                        If Not ChecarCLABE(n.ValorReceptor.CuentaBancaria.Trim) Then
                            Throw New System.ArgumentException("Error (Nomina - Verificación): El valor del campo CuentaBancaria del nodo Nomina.Receptor no es válido. Segun el digito de control de la CLABE")
                        End If
                    End If

                Else
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo CuentaBancaria del nodo Nomina.Receptor debe ser de tipo numérico")
                End If
            End If
        End If

        ' Count above 1 means at least one SubContratacion. With none, PorcentajeTiempo is not
        ' checked at all.
        If n.ValorReceptor.Count > 1 Then
            Dim porcSumaNom As Double = 0
            For i As Integer = 1 To n.ValorReceptor.Count - 1
                Dim SubContratacion As Complemento.NominaReceptor.NominaReceptorSubContratacion = n.ValorReceptor.Value(i)
                ' Shares are added in line order as Doubles; for example, 60 and 40 give 100 and
                ' pass.
                porcSumaNom = porcSumaNom + SubContratacion.PorcentajeTiempo
            Next
            ' The percentages are compared as CStr text against "100". CStr keeps 15
            ' significant digits, so binary leftovers such as 33.3 + 33.3 + 33.4 still print
            ' as "100". A PorcentajeTiempo outside 0 to 100 was stored as 0 and makes the sum
            ' fall short.
            If CStr(porcSumaNom) <> "100" Then
                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo PorcentajeTiempo del nodo Nomina.Receptor.SubContratacion debe sumar un total de 100 entre todas sus lineas")
            End If
        End If


        If n.ExistePercepciones Then
            ' The three subtotals together must equal TotalExento + TotalGravado, each side
            ' rounded to two decimals.
            If Round(valSueldosTotal + valSeparacionTotal + valJubilacionTotal, 2) > Round(n.ValorPercepciones.TotalExtento + n.ValorPercepciones.TotalGravado, 2) _
                                Or Round(valSueldosTotal + valSeparacionTotal + valJubilacionTotal, 2) < Round(n.ValorPercepciones.TotalExtento + n.ValorPercepciones.TotalGravado, 2) Then

                Throw New System.ArgumentException("Error (Nomina - Verificación): Los campos  TotalSueldos, TotalSeparacionIndemnizacion y TotalJubilacionPensionRetiro del nodo Nomina.Percepciones debe ser igual a la suma de TotalExento más TotalGravado")

            End If
        End If

        ' This is set True by the "014" branch once a line has matched the Incapacidades sum, and
        ' it is read in the Incapacidades block at the end.
        Dim ExisteIncapacidad As Boolean = False

        If n.ExistePercepciones Then

            ' A Count of 1 falls to the Else at the end of this block and throws.
            If n.ValorPercepciones.Count > 1 Then

                ' These are running sums for the loop: lines of every type, the separation lines,
                ' the pension lines, and ImporteGravado and ImporteExento over all lines.
                Dim SumaPercepcionesLineas As Double = 0
                Dim SumaPercepcionesSeparacion As Double = 0
                Dim SumaPercepcionesJubilacion As Double = 0
                Dim SumaPercepcionesJubilacionPensionRetiro As Double = 0
                Dim SumaPercepcionesJubilacionPensionRetiroExento As Double = 0
                Dim ExisteSeparacion As Boolean = False
                Dim ExisteJubilacion As Boolean = False

                ' The index runs from 1 to Count - 1, which skips the empty slot 0.
                For i As Integer = 1 To n.ValorPercepciones.Count - 1

                    Dim objPercepcion As Complemento.NominaPercepciones.NominaPercepcionesPercepcion = n.ValorPercepciones.Value(i)

                    ' Each Percepcion line needs ImporteGravado + ImporteExento above 0 after
                    ' rounding; either one alone may be 0.
                    If Round(objPercepcion.ImporteExento + objPercepcion.ImporteGravado, 2) <= 0 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): La suma de los campos TotalGravado y TotalExento del nodo Nomina.Percepciones deben ser mayor a cero")
                    End If

                    ' This accumulates ImporteGravado of every line, whatever its
                    ' TipoPercepcion, and is compared with TotalGravado after the loop.
                    SumaPercepcionesJubilacionPensionRetiro = SumaPercepcionesJubilacionPensionRetiro + objPercepcion.ImporteGravado

                    ' This accumulates ImporteExento of every line and is compared with
                    ' TotalExento after the loop.
                    SumaPercepcionesJubilacionPensionRetiroExento = SumaPercepcionesJubilacionPensionRetiroExento + objPercepcion.ImporteExento

                    ' Both amounts of every line are added here. The 022, 023, 025, 039 and
                    ' 044 shares are subtracted after the loop to leave the TotalSueldos part.
                    SumaPercepcionesLineas = SumaPercepcionesLineas + objPercepcion.ImporteExento + objPercepcion.ImporteGravado

                    ' The cases compare exact strings, so codes must carry their leading zeros to
                    ' reach their branch.
                    Select Case objPercepcion.TipoPercepcion

                        Case "014"

                            ' A TipoPercepcion "014" line requires an Incapacidades node with
                            ' lines. This line's ImporteExento + ImporteGravado must equal the
                            ' sum of ImporteMonetario. The test repeats for each "014" line.
                            If n.ExisteIncapacidades Then
                                If n.ValorIncapacidades.Count > 1 Then
                                    Dim SumaIncapacidadPorcentaje As Double = 0
                                    For j As Integer = 1 To n.ValorIncapacidades.Count - 1
                                        Dim objIncapacidades As Complemento.NominaIncapacidades.NominaIncapacidadesIncapacidad = n.ValorIncapacidades.Value(j)
                                        SumaIncapacidadPorcentaje = SumaIncapacidadPorcentaje + objIncapacidades.ImporteMonetario
                                    Next

                                    If Round(objPercepcion.ImporteExento + objPercepcion.ImporteGravado, 2) > Round(SumaIncapacidadPorcentaje, 2) _
                                        Or Round(objPercepcion.ImporteExento + objPercepcion.ImporteGravado, 2) < Round(SumaIncapacidadPorcentaje, 2) Then
                                        Throw New System.ArgumentException("Error (Nomina - Verificación): Los campos ImporteExento e ImporteGravado de la percepción '014' del nodo Nomina.Percepciones debe ser igual a la suma del ImporteMonetario de las líneas de Incapacidades")
                                    End If

                                    ' This records that a "014" line was matched against
                                    ' Incapacidades, for the cross-check after the deductions.
                                    ExisteIncapacidad = True
                                Else
                                    Throw New System.ArgumentException("Error (Nomina - Verificación): No puede declarar el nodo Incapacidades sin subnodos Incapacidad")
                                End If
                            Else
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo Incapacidades debe existir cuando se declara un TipoPercepcion '014'")
                            End If

                            ' A "014" line may carry neither HorasExtra nor AccionesOTitulos.
                            If objPercepcion.Count > 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra no debe existir cuando se declara un TipoPercepcion diferente a '019'")
                            End If

                            If objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos no debe existir cuando se declara un TipoPercepcion diferente a '045'")
                            End If

                        Case "019"

                            ' Count = 1 means only the empty slot, i.e. no HorasExtra was
                            ' attached to this line.
                            If objPercepcion.Count = 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra debe existir cuando se declara un TipoPercepcion '019'")
                            End If

                            If objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos no debe existir cuando se declara un TipoPercepcion diferente a '045'")
                            End If

                        Case "022", "023", "025"

                            ' Lines of type 022, 023 and 025 feed the
                            ' TotalSeparacionIndemnizacion check after the loop.
                            SumaPercepcionesSeparacion = SumaPercepcionesSeparacion + objPercepcion.ImporteExento + objPercepcion.ImporteGravado
                            ExisteSeparacion = True

                            If objPercepcion.Count > 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra no debe existir cuando se declara un TipoPercepcion diferente a '019'")
                            End If

                            If objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos no debe existir cuando se declara un TipoPercepcion diferente a '045'")
                            End If

                        Case "039"

                            ' Lines of type 039 and 044 feed the TotalJubilacionPensionRetiro
                            ' check after the loop.
                            SumaPercepcionesJubilacion = SumaPercepcionesJubilacion + objPercepcion.ImporteExento + objPercepcion.ImporteGravado
                            ExisteJubilacion = True

                            If n.ValorPercepciones.CountAt Then
                                ' For 039 with a JubilacionPensionRetiro node, a zero
                                ' TotalUnaExhibicion together with a positive MontoDiario or
                                ' TotalParcialidad is refused. A missing node is caught after
                                ' the loop.
                                If n.ValorPercepciones.ValueAt.TotalUnaExhibicion <= 0 And (n.ValorPercepciones.ValueAt.MontoDiario > 0 Or n.ValorPercepciones.ValueAt.TotalParcialidad > 0) Then
                                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalUnaExhibicion del nodo JubilacionPensionRetiro debe ir declarado, mientras que el campo MontoDiario y TotalParcialidad no deben existir")
                                End If
                            End If

                            If objPercepcion.Count > 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra no debe existir cuando se declara un TipoPercepcion diferente a '019'")
                            End If

                            If objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos no debe existir cuando se declara un TipoPercepcion diferente a '045'")
                            End If

                        ' A "044" line adds to the same pension totals as "039", with the opposite
                        ' JubilacionPensionRetiro rule below.
                        Case "044"

                            SumaPercepcionesJubilacion = SumaPercepcionesJubilacion + objPercepcion.ImporteExento + objPercepcion.ImporteGravado
                            ExisteJubilacion = True

                            If n.ValorPercepciones.CountAt Then
                                ' For 044 the reverse applies: a positive TotalUnaExhibicion
                                ' together with a zero MontoDiario or TotalParcialidad is
                                ' refused.
                                If n.ValorPercepciones.ValueAt.TotalUnaExhibicion > 0 And (n.ValorPercepciones.ValueAt.MontoDiario <= 0 Or n.ValorPercepciones.ValueAt.TotalParcialidad <= 0) Then
                                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalParcialidad y MontoDiario del nodo JubilacionPensionRetiro debe ir declarado, mientras que el campo TotalUnaExhibicion no deben existir")
                                End If
                            End If

                            If objPercepcion.Count > 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra no debe existir cuando se declara un TipoPercepcion diferente a '019'")
                            End If

                            If objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos no debe existir cuando se declara un TipoPercepcion diferente a '045'")
                            End If

                        Case "045"

                            ' Type 045 is the only one that may carry AccionesOTitulos, and it
                            ' must carry it.
                            If Not objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos debe existir cuando se declara un TipoPercepcion '045'")
                            End If

                            If objPercepcion.Count > 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra no debe existir cuando se declara un TipoPercepcion diferente a '019'")
                            End If

                        ' Types without a case of their own may carry neither HorasExtra nor
                        ' AccionesOTitulos, and they count toward TotalSueldos.
                        Case Else
                            If objPercepcion.Count > 1 Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo HorasExtra no debe existir cuando se declara un TipoPercepcion diferente a '019'")
                            End If

                            If objPercepcion.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo AccionesOTitulos no debe existir cuando se declara un TipoPercepcion diferente a '045'")
                            End If

                    End Select

                Next

                ' TotalGravado must equal the sum of ImporteGravado over all lines, to two
                ' decimals.
                If Round(SumaPercepcionesJubilacionPensionRetiro, 2) > Round(n.ValorPercepciones.TotalGravado, 2) Or Round(SumaPercepcionesJubilacionPensionRetiro, 2) < Round(n.ValorPercepciones.TotalGravado, 2) Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalGravado del nodo Nomina.Percepciones debe ser igual a la suma de ImporteGravado de las líneas Percepcion")
                End If

                ' TotalExento must equal the sum of ImporteExento over all lines, compared to two
                ' decimals. For example, lines of 1000 and 250.5 require a TotalExento of 1250.5.
                If Round(SumaPercepcionesJubilacionPensionRetiroExento, 2) > Round(n.ValorPercepciones.TotalExtento, 2) Or Round(SumaPercepcionesJubilacionPensionRetiroExento, 2) < Round(n.ValorPercepciones.TotalExtento, 2) Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalExento del nodo Nomina.Percepciones debe ser igual a la suma de ImporteExento de las líneas Percepcion")
                End If

                ' Lines of types other than 022, 023, 025, 039 and 044 must add up to
                ' TotalSueldos. The test runs only when that remainder is above 0, so a
                ' receipt made only of separation or pension lines skips it. For example, a
                ' 8000 line of another type plus a 2000 line of type 022 leaves 8000, so
                ' TotalSueldos must be 8000.00.
                If Round(SumaPercepcionesLineas - (SumaPercepcionesJubilacion + SumaPercepcionesSeparacion), 2) > 0 Then

                    If Round(SumaPercepcionesLineas - (SumaPercepcionesJubilacion + SumaPercepcionesSeparacion), 2) > Round(valSueldosTotal, 2) _
                        Or Round(SumaPercepcionesLineas - (SumaPercepcionesJubilacion + SumaPercepcionesSeparacion), 2) < Round(valSueldosTotal, 2) Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalSueldos del nodo Nomina.Percepciones debe ser igual a la suma de ImporteExento e ImporteGravado de las líneas con TipoPercepcion diferente a '022', '023', '025', '039' y '044'")
                    End If

                End If

                If ExisteSeparacion Then

                    ' The separation lines must add up to TotalSeparacionIndemnizacion, and
                    ' the SeparacionIndemnizacion node must be attached.
                    If Round(SumaPercepcionesSeparacion, 2) > Round(valSeparacionTotal, 2) Or Round(SumaPercepcionesSeparacion, 2) < Round(valSeparacionTotal, 2) Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalSeparacionIndemnizacion del nodo Nomina.Percepciones debe ser igual a la suma de ImporteExento e ImporteGravado de las líneas con TipoPercepcion '022', '023' y '025'")
                    End If

                    If Not n.ValorPercepciones.CountAt2 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo SeparacionIndemnizacion del nodo Nomina.Percepciones debe existir cuando hay líneas con TipoPercepcion '022', '023' y '025'")
                    End If

                Else

                    ' Without separation lines, the SeparacionIndemnizacion node must not be
                    ' attached.
                    If n.ValorPercepciones.CountAt2 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo SeparacionIndemnizacion del nodo Nomina.Percepciones no debe existir cuando no hay líneas con TipoPercepcion '022', '023' y '025'")
                    End If

                End If

                ' The "039" and "044" lines must add up to TotalJubilacionPensionRetiro, and the
                ' JubilacionPensionRetiro node must be attached. Without such lines, the node must
                ' be absent.
                If ExisteJubilacion Then

                    If Round(SumaPercepcionesJubilacion, 2) > Round(valJubilacionTotal, 2) Or Round(SumaPercepcionesJubilacion, 2) < Round(valJubilacionTotal, 2) Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalJubilacionPensionRetiro del nodo Nomina.Percepciones debe ser igual a la suma de ImporteExento e ImporteGravado de las líneas con TipoPercepcion '039' y '044'")
                    End If

                    If Not n.ValorPercepciones.CountAt Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo JubilacionPensionRetiro del nodo Nomina.Percepciones debe existir cuando hay líneas con TipoPercepcion '039' y '044'")
                    End If
                Else
                    If n.ValorPercepciones.CountAt Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo JubilacionPensionRetiro del nodo Nomina.Percepciones no debe existir cuando no hay líneas con TipoPercepcion '039' y '044'")
                    End If
                End If

                If Not ExisteSeparacion Then
                    ' Without separation lines, TotalSeparacionIndemnizacion must be left at
                    ' -1; even 0 counts as declared.
                    If n.ValorPercepciones.TotalSeparacionIndemnizacion >= 0 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalSeparacionIndemnizacion del nodo Nomina.Percepciones no debe existir cuando no hay TipoPercepcion '022', '023' y '025'")
                    End If
                Else
                    If Not n.ValorPercepciones.CountAt2 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo SeparacionIndemnizacion debe existir cuando se declara un TipoPercepcion '022', '023' y '025'")
                    End If
                End If

                If Not ExisteJubilacion Then
                    ' Without 039 or 044 lines, TotalJubilacionPensionRetiro must be left at
                    ' -1; even 0 counts as declared.
                    If n.ValorPercepciones.TotalJubilacionPensionRetiro >= 0 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalJubilacionPensionRetiro del nodo Nomina.Percepciones no debe existir cuando no hay TipoPercepcion '039' y '044'")
                    End If
                Else
                    If n.ValorPercepciones.Count = 0 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo JubilacionPensioRetiro debe existir cuando se declara un TipoPercepcion '039' y '044'")
                    End If
                End If

            Else
                ' An attached Percepciones node with Count 1 has no lines and is refused here.
                Throw New System.ArgumentException("Error (Nomina - Verificación): No puede declarar el nodo Percepciones sin subnodos Percepcion")
            End If
        End If

        ' This is set True by the "006" branch once a line has matched the Incapacidades sum.
        Dim ExisteIncapacidadDeduccion As Boolean = False
        If n.ExisteDeducciones Then
            ' A Count of 1 falls to the Else below and throws.
            If n.ValorDeducciones.Count > 1 Then

                ' SumaDeduccionesIplt adds the "002" amounts, and SumaDeduccionesOtras adds every
                ' other type.
                Dim SumaDeduccionesIplt As Double = 0
                Dim SumaDeduccionesOtras As Double = 0

                For i As Integer = 1 To n.ValorDeducciones.Count - 1

                    Dim objDeduccion As Complemento.NominaDeducciones.NominaDeduccionesDeduccion = n.ValorDeducciones.Value(i)

                    ' Type "002" deductions feed TotalImpuestosRetenidos. Every other type,
                    ' "006" included, feeds TotalOtrasDeducciones.
                    Select Case objDeduccion.TipoDeduccion

                        Case "002"

                            SumaDeduccionesIplt = SumaDeduccionesIplt + objDeduccion.Importe

                        Case "006"

                            SumaDeduccionesOtras = SumaDeduccionesOtras + objDeduccion.Importe

                            ' A "006" deduction requires Incapacidades with lines whose
                            ' ImporteMonetario sum equals this line's Importe. The test
                            ' repeats for each "006" line.
                            If n.ExisteIncapacidades Then
                                If n.ValorIncapacidades.Count > 1 Then
                                    Dim sumaIncapacidad As Double = 0
                                    For j As Integer = 1 To n.ValorIncapacidades.Count - 1
                                        Dim objIncapacidad As Complemento.NominaIncapacidades.NominaIncapacidadesIncapacidad = n.ValorIncapacidades.Value(j)
                                        sumaIncapacidad = sumaIncapacidad + objIncapacidad.ImporteMonetario
                                    Next

                                    ' For example, Incapacidad amounts of 300 and 200 require the
                                    ' "006" Importe to be 500.
                                    If Round(objDeduccion.Importe, 2) > Round(sumaIncapacidad, 2) Or Round(objDeduccion.Importe, 2) < Round(sumaIncapacidad, 2) Then
                                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Importe del nodo Nomina.Deducciones.Deduccion debe ser igual a la suma de ImporteMonetario de todas las lineas de Incapacidades cuando el TipoDeduccion es '006'")
                                    Else
                                        ExisteIncapacidadDeduccion = True
                                    End If
                                Else
                                    Throw New System.ArgumentException("Error (Nomina - Verificación): No puede declarar el nodo Incapacidades sin subnodos Incapacidad")
                                End If
                            Else
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo Incapacidades debe existir cuando se declara un TipoDeduccion '006'")
                            End If
                        Case Else
                            SumaDeduccionesOtras = SumaDeduccionesOtras + objDeduccion.Importe
                    End Select

                Next

                ' TotalImpuestosRetenidos (0 when -1) must equal the sum of the "002" amounts.
                ' When there are no "002" lines, the message says the total must be omitted.
                If Round(valImpuestosRetenidosTotal, 2) > Round(SumaDeduccionesIplt, 2) Or Round(valImpuestosRetenidosTotal, 2) < Round(SumaDeduccionesIplt, 2) Then
                    ' For example, a TotalImpuestosRetenidos of 100 with no "002" lines gets the
                    ' "must not exist" message, while "002" lines of 800 and 400 require exactly
                    ' 1200.
                    If Round(SumaDeduccionesIplt, 2) = 0 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalImpuestosRetenidos del nodo Nomina.Deducciones no debe existir cuando no hay TipoDeduccion '002'")
                    Else
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalImpuestosRetenidos del nodo Nomina.Deducciones debe ser igual a la suma de Importes de todas las deducciones con TipoDeduccion '002'")
                    End If
                End If

                ' TotalOtrasDeducciones (0 when -1) must equal the sum of all amounts not of
                ' type "002".
                If Round(valOtrasDeduccionesTotal, 2) > Round(SumaDeduccionesOtras, 2) Or Round(valOtrasDeduccionesTotal, 2) < Round(SumaDeduccionesOtras, 2) Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalOtrasDeducciones del nodo Nomina.Deducciones debe ser igual a la suma de Importes de todas las deducciones diferentes a TipoDeduccion '002'")
                End If

            Else
                Throw New System.ArgumentException("Error (Nomina - Verificación): No puede declarar el nodo Deducciones sin subnodos Deduccion")
            End If
        End If

        If n.ExisteOtrosPagos Then

            If n.ValorOtrosPagos.Count > 1 Then

                ' This sums every OtroPago amount, whatever its type.
                Dim SumaOtrosPagos As Double = 0

                For i As Integer = 1 To n.ValorOtrosPagos.Count - 1

                    Dim objOtrosPagos As Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago = n.ValorOtrosPagos.Value(i)

                    ' The OtroPago constructor already requires Importe > 0. Here it is tested
                    ' after rounding to two decimals, so 0.004 fails.
                    If Round(objOtrosPagos.Importe, 2) <= 0 Then
                        Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Importe del nodo Nomina.Deducciones.Deduccion debe ser mayor a cero")
                    End If

                    ' Unrounded amounts are added, and only the final sum is rounded for the
                    ' comparison with TotalOtrosPagos.
                    SumaOtrosPagos = SumaOtrosPagos + objOtrosPagos.Importe

                    Select Case objOtrosPagos.TipoOtroPago

                        Case "002"

                            ' TipoOtroPago "002" requires a SubsidioAlEmpleo whose
                            ' SubsidioCausado is at least the line Importe.
                            If Not objOtrosPagos.Count Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo SubsidioAlEmpleo debe existir cuando existe un TipoOtro pago igual a '002'")
                            End If

                            ' Not applies to the whole comparison, so only a subsidy below the
                            ' Importe throws. For example, SubsidioCausado 400 with Importe 350
                            ' passes, and 300 with Importe 350 throws.
                            If Not Round(objOtrosPagos.Value.SubsidioCausado, 2) >= Round(objOtrosPagos.Importe, 2) Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo SubsidioCausado del nodo Nomina.Deducciones.Deduccion.SubsidioAlEmpleo debe ser mayor ó igual al Importe del nodo OtroPago")
                            End If

                        Case "004"

                            ' TipoOtroPago "004" requires a CompensacionSaldosAFavor. This
                            ' Throw keeps ValueAt from being Nothing below.
                            If Not objOtrosPagos.CountAt Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El nodo ComprensacionSaldosAFavor debe existir cuando existe un TipoOtro pago igual a '004'")
                            End If

                            Dim ComprensacionSaldosAFavor As Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago.NominaOtroPagoCompensacionSaldosAFavor = objOtrosPagos.ValueAt

                            ' SaldoAFavor must be at least RemanenteSalFav.
                            If Round(ComprensacionSaldosAFavor.SaldoAFavor, 2) < Round(ComprensacionSaldosAFavor.RemanenteSalFav, 2) Then
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo SaldoAFavor del nodo Nomina.Deducciones.Deduccion.CompensacionSaldosAFavor debe ser mayor ó igual a RemanenteSalFav")
                            End If

                            ' Año must be earlier than the year of Comprobante.Fecha; for
                            ' example, a receipt dated 2024 accepts 2023 at most. The
                            ' constructor already requires 2016 or later.
                            If ComprensacionSaldosAFavor.Año >= Year(c.Fecha) Then
                                ' For example, a Comprobante.Fecha in 2024 accepts Año values from
                                ' 2016 to 2023.
                                Throw New System.ArgumentException("Error (Nomina - Verificación): El campo Año del nodo Nomina.Deducciones.Deduccion.CompensacionSaldosAFavor debe ser menor al año en curso")
                            End If

                    End Select

                Next

                ' TotalOtrosPagos (0 when -1) must equal the sum of all OtroPago amounts, to
                ' two decimals.
                If Round(SumaOtrosPagos, 2) > Round(valOtrosPagosTotal, 2) Or Round(SumaOtrosPagos, 2) < Round(valOtrosPagosTotal, 2) Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): El campo TotalOtrosPagos del nodo Nomina debe ser igual a la sumatoria de todas las lineas OtroPago")
                End If

            Else
                Throw New System.ArgumentException("Error (Nomina - Verificación): No puede declarar el nodo OtrosPagos sin subnodos OtroPago")
            End If

        End If

        ' Incapacidades-------------------------------------------------------------------------

        If Not n.ExisteIncapacidades Then

            ' The message names whichever line types set a flag.
            If ExisteIncapacidad Then
                If ExisteIncapacidadDeduccion Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): Es obligatorio el nodo Incapacidades cuando existe una Percepción con TipoPercepcion '014' ó una Deducción con TipoDeduccion '006'")
                Else
                    Throw New System.ArgumentException("Error (Nomina - Verificación): Es obligatorio el nodo Incapacidades cuando existe una Percepción con TipoPercepcion '014'")
                End If
            Else
                If ExisteIncapacidadDeduccion Then
                    Throw New System.ArgumentException("Error (Nomina - Verificación): Es obligatorio el nodo Incapacidades cuando existe una Deducción con TipoDeduccion '006'")
                End If
            End If

        Else

            ' With Incapacidades attached, at least one of the two flags must have been set by the
            ' Percepcion or Deduccion loops above.
            If Not ExisteIncapacidad Then

                If Not ExisteIncapacidadDeduccion Then
                    ' An Incapacidades node must be matched by at least one "014" percepción
                    ' or "006" deducción.
                    Throw New System.ArgumentException("Error (Nomina - Verificación): Es obligatorio una Percepción con TipoPercepcion '014' ó una Deducción con TipoDeduccion '006' cuando se ha establecido el nodo Incapacidades")
                End If

            End If

        End If

        If Not IsNothing(t) Then
            ' A CfdiRelacionados object without UUIDs is refused; pass Nothing to leave the
            ' node out.
            If t.Count = 0 Then
                Throw New System.ArgumentException("Error (Validación): El nodo CfdiRelacionados debe contener por lo menos una relación de UUID")
            End If
        End If

        ' The XML is built only after every check above has passed. A verification failure
        ' therefore throws before anything is written to ArchivoXML.
        NominaXML(ArchivoXML, Certificado, Llave, Pass, c, t, em, rec, n, Online)

        Try
            ' ValidarCFDI runs against the file already written. Any failure is rethrown as an
            ' ArgumentException that keeps only the original message, with the "Error (Nomina
            ' - Validación): " prefix added.
            ValidarCFDI(ArchivoXML, Online)
        Catch ex As Exception
            Throw New System.ArgumentException("Error (Nomina - Validación): " & ex.Message)
        End Try

    End Sub

End Class
