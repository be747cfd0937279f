Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.xml
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Net.Mail

''' <summary>
''' Validates an SDK serial number in two stages and records the result in the shared fields
''' rfclicencia and tipolicencia. First the trimmed serial is decrypted and split on "@" into three
''' parts: an RFC or a date, a license letter, and a version tag that must be "XML31". Then, unless
''' the type is "T", a per-serial .ini file under dirini acts as a daily cache. If that file matches
''' and is dated today, nothing more happens. Otherwise the ValidarLicencia web service is called,
''' and its code either refreshes the cache or resets the fields to a fixed RFC with type "T".
''' Rejections are raised as ArgumentException.
''' </summary>
Public Class LicenciasBuildCFDI
''' <summary>
''' A blank serial skips parsing, so the later type test uses whatever tipolicencia already held.
''' </summary>
Public Sub Licencia(ByVal NoSerie As String)
        If NoSerie.Trim.Length > 0 Then
            Dim partes() As String
            Try
                ' Any failure inside DecryptData is reported as a version mismatch rather than
                ' passed on.
                partes = Split(DecryptData(NoSerie.Trim), "@")
            Catch ex As Exception
                Throw New ArgumentException("La licencia introducida no corresponde a la version de este SDK (Licencia SDK BuildCFDI 3.1)")
            End Try

            ' Exactly three parts are required; a decrypted "A@P@XML31" splits into three and
            ' continues, while "A@P" gives two and is rejected.
            If partes.Length <> 3 Then
                Throw New ArgumentException("Se desconoce el tipo de licencia introducida (Licencia SDK BuildCFDI 3.1)")
            Else

                ' An RFC-shaped first part marks a P or T license tied to that RFC, and this is
                ' the only branch that sets rfclicencia from the serial.
                If catCFDI_String(partes(0), opCATCFDI_String.RFC) = True Then
                    If partes(1) <> "P" And partes(1) <> "T" Then
                        Throw New ArgumentException("Se desconoce el tipo de licencia introducida (Licencia SDK BuildCFDI 3.1)")
                    End If

                    If partes(2) <> "XML31" Then
                        Throw New ArgumentException("La licencia introducida no corresponde a la version de este SDK (Licencia SDK BuildCFDI 3.1)")
                    End If

                    rfclicencia = partes(0)
                    tipolicencia = partes(1)
                ElseIf IsDate(partes(0)) Then
                    ' The dates are compared as yyyy-MM-dd text, so only a date equal to today is
                    ' rejected; a date one day earlier or later passes.
                    If Format(CDate(partes(0)), "yyyy-MM-dd") = Format(Now, "yyyy-MM-dd") Then
                        Throw New ArgumentException("El tiempo de esta licencia se ha terminado (Licencia SDK BuildCFDI 3.1)")
                    End If

                    If partes(1) <> "I" Then
                        Throw New ArgumentException("Se desconoce el tipo de licencia introducida (Licencia SDK BuildCFDI 3.1)")
                    End If

                    If partes(2) <> "XML31" Then
                        Throw New ArgumentException("La licencia introducida no corresponde a la version de este SDK (Licencia SDK BuildCFDI 3.1)")
                    End If

                    tipolicencia = "I"
                End If
            End If
        End If

        ' Type T skips the cache and the service, and every other value goes through them,
        ' including a value left over from an earlier call.
        If tipolicencia <> "T" Then
            If System.IO.File.Exists(dirini & NoSerie.Trim & ".ini") Then
                ' A Serie entry that differs from the serial, or a Fecha that is missing or
                ' unparsable, resets the fields and throws outside any Try, so that error reaches
                ' the caller.
                If NoSerie.Trim = LeerIni(dirini & NoSerie.Trim & ".ini", "ParametrosBuild31", "Serie", "") Then
                    If IsDate(LeerIni(dirini & NoSerie.Trim & ".ini", "ParametrosBuild31", "Fecha", "")) Then
                        ' When Fecha already equals today, the service is not called, so online
                        ' validation happens at most once per day per serial.
                        If Format(Now, "yyyy-MM-dd") <> LeerIni(dirini & NoSerie.Trim & ".ini", "ParametrosBuild31", "Fecha", "") Then
                            Try
                                Dim ws As New tcCFDI1.ServCFDI
                                ' A Timeout of -1 makes the proxy wait without limit for the
                                ' reply.
                                ws.Timeout = -1
                                ' Codes 0, 1000 and 1001 reset the fields and throw, code 1
                                ' refreshes the cache, and any other code changes nothing.
                                Select Case ws.ValidarLicencia(NoSerie)
                                    Case 0
                                        rfclicencia = "XAXX010101000"
                                        tipolicencia = "T"
                                        Throw New ArgumentException("La licencia introducida se encuentra suspendida. Por favor contacte con soporte técnico (Licencia SDK BuildCFDI 3.1)")
                                    Case 1
                                        Try
                                            ' Overwrites the cache with a blank line, the section
                                            ' header, the serial and today's date, so the next
                                            ' call on the same day stops at the Fecha check.
                                            Dim sw As New System.IO.StreamWriter(dirini & NoSerie.Trim & ".ini", False, System.Text.Encoding.UTF8)
                                            sw.WriteLine()
                                            sw.WriteLine("[ParametrosBuild31]")
                                            sw.WriteLine("Serie=" & NoSerie.Trim)
                                            sw.WriteLine("Fecha=" & Format(Now, "yyyy-MM-dd"))
                                            sw.Close()
                                        Catch ex As Exception

                                        End Try
                                    Case 1000
                                        rfclicencia = "XAXX010101000"
                                        tipolicencia = "T"
                                        Throw New ArgumentException("La licencia introducida no existe (Licencia SDK BuildCFDI 3.1)")
                                    Case 1001
                                        rfclicencia = "XAXX010101000"
                                        tipolicencia = "T"
                                        Throw New ArgumentException("Introduzca un No. de Serie válido (Licencia SDK BuildCFDI 3.1)")
                                End Select
                            Catch ex As Exception
                                ' Every exception from the block ends here, including the
                                ' ArgumentExceptions from the Select cases; the cache file is
                                ' deleted and the exception is not rethrown.
                                Try
                                    System.IO.File.Delete(dirini & NoSerie.Trim & ".ini")
                                Catch ex2 As Exception

                                End Try
                            End Try
                        End If
                    Else
                        rfclicencia = "XAXX010101000"
                        tipolicencia = "T"
                        Throw New ArgumentException("Se han modificado parametros de configuración de la licencia. Por favor contacte con soporte técnico (Licencia SDK BuildCFDI 3.1)")
                    End If
                Else
                    rfclicencia = "XAXX010101000"
                    tipolicencia = "T"
                    Throw New ArgumentException("Se han modificado parametros de configuración de la licencia. Por favor contacte con soporte técnico (Licencia SDK BuildCFDI 3.1)")
                End If
            Else
                ' With no cache file the service is always consulted, and its codes are handled
                ' exactly as in the cached branch.
                Try
                    Dim ws As New tcCFDI1.ServCFDI
                    ws.Timeout = -1
                    Select Case ws.ValidarLicencia(NoSerie)
                        Case 0
                            rfclicencia = "XAXX010101000"
                            tipolicencia = "T"
                            Throw New ArgumentException("La licencia introducida se encuentra suspendida. Por favor contacte con soporte técnico (Licencia SDK BuildCFDI 3.1)")
                        Case 1
                            Try
                                Dim sw As New System.IO.StreamWriter(dirini & NoSerie.Trim & ".ini", False, System.Text.Encoding.UTF8)
                                sw.WriteLine()
                                sw.WriteLine("[ParametrosBuild31]")
                                sw.WriteLine("Serie=" & NoSerie.Trim)
                                sw.WriteLine("Fecha=" & Format(Now, "yyyy-MM-dd"))
                                sw.Close()
                            Catch ex As Exception

                            End Try
                        Case 1000
                            rfclicencia = "XAXX010101000"
                            tipolicencia = "T"
                            Throw New ArgumentException("La licencia introducida no existe (Licencia SDK BuildCFDI 3.1)")
                        Case 1001
                            rfclicencia = "XAXX010101000"
                            tipolicencia = "T"
                            Throw New ArgumentException("Introduzca un No. de Serie válido (Licencia SDK BuildCFDI 3.1)")
                    End Select
                Catch ex As Exception
                    Try
                        ' File.Delete does not throw when the file is absent, so this also runs
                        ' harmlessly when code 1 was never returned.
                        System.IO.File.Delete(dirini & NoSerie.Trim & ".ini")
                    Catch ex2 As Exception

                    End Try
                End Try
            End If
        End If
    End Sub
End Class
