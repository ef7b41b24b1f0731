' STAND-IN for the PAC that stamps the payroll CFDI (Facturama's API as the program calls it).
' Basic auth against the user and password it was started with; POST /api-lite/csds stores the
' certificate it is sent; POST /api-lite/3/cfdis stamps what it is sent: gives it an Id, a UUID,
' the serie, folio and date, and builds the CFDI 4.0 payroll XML (with its TimbreFiscalDigital)
' from the request's own data; GET /api/Cfdi/xml/issuedLite/{Id} returns that XML in base64.
' Stamped XML and uploaded CSDs are kept in a folder of this machine.
Imports System.Text
Imports System.Xml.Linq

Public Class Pac
    Inherits ServidorHttp

    Private ReadOnly credencial As String
    Private ReadOnly carpeta As String
    Private Shared ReadOnly Cfdi As XNamespace = "http://www.sat.gob.mx/cfd/4"
    Private Shared ReadOnly Nom As XNamespace = "http://www.sat.gob.mx/nomina12"
    Private Shared ReadOnly Tfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"

    Public Sub New(puerto As Integer, usuario As String, clave As String, carpetaDatos As String)
        MyBase.New(puerto)
        credencial = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(usuario & ":" & clave))
        carpeta = carpetaDatos
        Directory.CreateDirectory(carpeta)
    End Sub

    Private Shared Function D(o As Object, ParamArray ruta() As String) As Object
        For Each k In ruta
            Dim dic = TryCast(o, Dictionary(Of String, Object))
            If dic Is Nothing OrElse Not dic.TryGetValue(k, o) Then Return Nothing
        Next
        Return o
    End Function

    Private Shared Function Lista(o As Object) As IEnumerable(Of Dictionary(Of String, Object))
        Return If(TryCast(o, Object()), New Object() {}).Cast(Of Dictionary(Of String, Object))()
    End Function

    Private Shared Function Imp(v As Object) As String
        Return Convert.ToDecimal(If(v, 0D)).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    Protected Overrides Sub Atender(ctx As HttpListenerContext)
        ' Only a header byte-for-byte equal to the credentials given at start passes; any other
        ' gets 401.
        If ctx.Request.Headers("Authorization") <> credencial Then
            Responder(ctx, 401, New Dictionary(Of String, Object) From {{"Message", "Authorization has been denied for this request."}})
            Return
        End If
        Dim ruta = ctx.Request.Url.AbsolutePath
        If ctx.Request.HttpMethod = "POST" AndAlso ruta = "/api-lite/csds" Then
            Dim csd = LeerJson(ctx)
            ' The certificate is written to disk as received, without the checks a real PAC makes
            ' on the certificate, key and password.
            File.WriteAllText(Path.Combine(carpeta, "csd_" & Convert.ToString(csd("Rfc")) & ".json"), Json.Serialize(csd))
            Responder(ctx, 200, "{}")
        ElseIf ctx.Request.HttpMethod = "POST" AndAlso ruta = "/api-lite/3/cfdis" Then
            Dim p = LeerJson(ctx)
            Dim nomina = D(p, "Complemento", "Payroll")
            ' Only a blank Receiver.Rfc or a missing Payroll complement is rejected; a real PAC
            ' validates the whole CFDI and turns down far more requests.
            If String.IsNullOrWhiteSpace(Convert.ToString(D(p, "Receiver", "Rfc"))) OrElse nomina Is Nothing Then
                Responder(ctx, 400, New Dictionary(Of String, Object) From {{"Message", "La solicitud no es válida."}, {"ModelState", New Dictionary(Of String, Object) From {{"Receiver.Rfc", New Object() {"El RFC del receptor es requerido"}}}}})
                Return
            End If
            Dim id = Guid.NewGuid().ToString("N").Substring(0, 20)
            Dim uuid = Guid.NewGuid().ToString().ToUpperInvariant()
            Dim fecha = Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")
            Dim percepciones = Lista(D(nomina, "Perceptions", "Details")).ToList()
            Dim deducciones = Lista(D(nomina, "Deductions", "Details")).ToList()
            Dim otros = Lista(D(nomina, "OtherPayments")).ToList()
            Dim subtotal = percepciones.Sum(Function(x) Convert.ToDecimal(If(D(x, "TaxedAmount"), 0D)) + Convert.ToDecimal(If(D(x, "ExemptAmount"), 0D))) + otros.Sum(Function(x) Convert.ToDecimal(If(D(x, "Amount"), 0D)))
            Dim descuento = deducciones.Sum(Function(x) Convert.ToDecimal(If(D(x, "Amount"), 0D)))
            Dim serie = Convert.ToString(If(D(p, "Serie"), "N"))
            Dim folio = Convert.ToString(If(D(p, "Folio"), "1"))
            ' Totals are rebuilt from the request's own amounts, NoCertificado and
            ' NoCertificadoSAT are fixed text, and SelloCFD and SelloSAT are only base64 of the id
            ' and UUID, not the digital signatures a real stamp carries.
            Dim xml As New XElement(Cfdi + "Comprobante",
                New XAttribute(XNamespace.Xmlns + "cfdi", Cfdi), New XAttribute(XNamespace.Xmlns + "nomina12", Nom), New XAttribute(XNamespace.Xmlns + "tfd", Tfd),
                New XAttribute("Version", "4.0"), New XAttribute("Serie", serie), New XAttribute("Folio", folio), New XAttribute("Fecha", fecha),
                New XAttribute("SubTotal", Imp(subtotal)), New XAttribute("Descuento", Imp(descuento)), New XAttribute("Total", Imp(subtotal - descuento)),
                New XAttribute("TipoDeComprobante", "N"), New XAttribute("MetodoPago", Convert.ToString(If(D(p, "PaymentMethod"), "PUE"))),
                New XAttribute("LugarExpedicion", Convert.ToString(D(p, "ExpeditionPlace"))), New XAttribute("NoCertificado", "30001000000500003416"),
                New XElement(Cfdi + "Emisor", New XAttribute("Rfc", Convert.ToString(D(p, "Issuer", "Rfc"))), New XAttribute("Nombre", Convert.ToString(D(p, "Issuer", "Name"))),
                             New XAttribute("RegimenFiscal", Convert.ToString(D(p, "Issuer", "FiscalRegime")))),
                New XElement(Cfdi + "Receptor", New XAttribute("Rfc", Convert.ToString(D(p, "Receiver", "Rfc"))), New XAttribute("Nombre", Convert.ToString(D(p, "Receiver", "Name"))),
                             New XAttribute("DomicilioFiscalReceptor", Convert.ToString(D(p, "Receiver", "TaxZipCode"))),
                             New XAttribute("RegimenFiscalReceptor", Convert.ToString(D(p, "Receiver", "FiscalRegime"))), New XAttribute("UsoCFDI", Convert.ToString(D(p, "Receiver", "CfdiUse")))),
                New XElement(Cfdi + "Complemento",
                    New XElement(Nom + "Nomina", New XAttribute("Version", "1.2"), New XAttribute("TipoNomina", Convert.ToString(If(D(nomina, "Type"), "O"))),
                        New XAttribute("FechaPago", Convert.ToString(D(nomina, "PaymentDate")).Split("T"c)(0)),
                        New XAttribute("FechaInicialPago", Convert.ToString(D(nomina, "InitialPaymentDate")).Split("T"c)(0)),
                        New XAttribute("FechaFinalPago", Convert.ToString(D(nomina, "FinalPaymentDate")).Split("T"c)(0)),
                        New XAttribute("NumDiasPagados", Convert.ToString(D(nomina, "DaysPaid"))),
                        New XAttribute("TotalPercepciones", Imp(percepciones.Sum(Function(x) Convert.ToDecimal(If(D(x, "TaxedAmount"), 0D)) + Convert.ToDecimal(If(D(x, "ExemptAmount"), 0D))))),
                        New XAttribute("TotalDeducciones", Imp(descuento)),
                        New XElement(Nom + "Emisor", New XAttribute("RegistroPatronal", Convert.ToString(If(D(nomina, "Issuer", "EmployerRegistration"), "")))),
                        New XElement(Nom + "Receptor", New XAttribute("Curp", Convert.ToString(D(nomina, "Employee", "Curp"))),
                            New XAttribute("NumSeguridadSocial", Convert.ToString(If(D(nomina, "Employee", "SocialSecurityNumber"), ""))),
                            New XAttribute("FechaInicioRelLaboral", Convert.ToString(If(D(nomina, "Employee", "StartDateLaborRelations"), "")).Split("T"c)(0)),
                            New XAttribute("TipoContrato", Convert.ToString(D(nomina, "Employee", "ContractType"))), New XAttribute("TipoJornada", Convert.ToString(D(nomina, "Employee", "TypeOfJourney"))),
                            New XAttribute("NumEmpleado", Convert.ToString(If(D(nomina, "Employee", "EmployeeNumber"), ""))), New XAttribute("Puesto", Convert.ToString(If(D(nomina, "Employee", "Position"), ""))),
                            New XAttribute("PeriodicidadPago", Convert.ToString(D(nomina, "Employee", "FrequencyPayment"))),
                            New XAttribute("SalarioDiarioIntegrado", Imp(D(nomina, "Employee", "DailySalary")))),
                        New XElement(Nom + "Percepciones", percepciones.Select(Function(x) New XElement(Nom + "Percepcion",
                            New XAttribute("TipoPercepcion", Convert.ToString(D(x, "PerceptionType"))), New XAttribute("Clave", Convert.ToString(D(x, "Code"))),
                            New XAttribute("Concepto", Convert.ToString(D(x, "Description"))), New XAttribute("ImporteGravado", Imp(D(x, "TaxedAmount"))), New XAttribute("ImporteExento", Imp(D(x, "ExemptAmount")))))),
                        If(deducciones.Count = 0, Nothing, New XElement(Nom + "Deducciones", deducciones.Select(Function(x) New XElement(Nom + "Deduccion",
                            New XAttribute("TipoDeduccion", Convert.ToString(D(x, "DeduccionType"))), New XAttribute("Clave", Convert.ToString(D(x, "Code"))),
                            New XAttribute("Concepto", Convert.ToString(D(x, "Description"))), New XAttribute("Importe", Imp(D(x, "Amount"))))))),
                        If(otros.Count = 0, Nothing, New XElement(Nom + "OtrosPagos", otros.Select(Function(x) New XElement(Nom + "OtroPago",
                            New XAttribute("TipoOtroPago", Convert.ToString(D(x, "OtherPaymentType"))), New XAttribute("Clave", Convert.ToString(D(x, "Code"))),
                            New XAttribute("Concepto", Convert.ToString(D(x, "Description"))), New XAttribute("Importe", Imp(D(x, "Amount"))),
                            If(D(x, "EmploymentSubsidy") Is Nothing, Nothing, New XElement(Nom + "SubsidioAlEmpleo", New XAttribute("SubsidioCausado", Imp(D(x, "EmploymentSubsidy", "Amount")))))))))),
                    New XElement(Tfd + "TimbreFiscalDigital", New XAttribute("Version", "1.1"), New XAttribute("UUID", uuid), New XAttribute("FechaTimbrado", fecha),
                        New XAttribute("RfcProvCertif", "SPR190613I52"), New XAttribute("SelloCFD", Convert.ToBase64String(Encoding.UTF8.GetBytes(id & uuid))),
                        New XAttribute("NoCertificadoSAT", "30001000000500003456"), New XAttribute("SelloSAT", Convert.ToBase64String(Encoding.UTF8.GetBytes(uuid))))))
            File.WriteAllText(Path.Combine(carpeta, id & ".xml"), "<?xml version=""1.0"" encoding=""utf-8""?>" & xml.ToString(SaveOptions.DisableFormatting))
            Responder(ctx, 201, New Dictionary(Of String, Object) From {{"Id", id}, {"Serie", serie}, {"Folio", folio}, {"Date", fecha},
                                                                       {"Complement", New Dictionary(Of String, Object) From {{"TaxStamp", New Dictionary(Of String, Object) From {{"Uuid", uuid}, {"Date", fecha}}}}}})
        ElseIf ctx.Request.HttpMethod = "GET" AndAlso ruta.StartsWith("/api/Cfdi/xml/issuedLite/") Then
            Dim archivo = Path.Combine(carpeta, Path.GetFileName(ruta.Substring("/api/Cfdi/xml/issuedLite/".Length)) & ".xml")
            If Not File.Exists(archivo) Then Responder(ctx, 404, "") : Return
            Responder(ctx, 200, New Dictionary(Of String, Object) From {{"ContentEncoding", "base64"}, {"ContentType", "xml"}, {"Content", Convert.ToBase64String(File.ReadAllBytes(archivo))}})
        Else
            Responder(ctx, 404, "")
        End If
    End Sub
End Class
