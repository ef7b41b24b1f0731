' STAND-IN for the SAT's payroll catalogue download (catNomina.xls). It builds the workbook from
' a plain data file that a test or a tryer writes, one line per key: <hoja>|<clave>|<descripcion>
' (e.g. c_TipoPercepcion|001|Sueldos). Each sheet has a title row, a header row whose first cell
' is the sheet name, and then the keys, which is what modCatalogosSatNomina reads. The workbook is
' served in the .xlsx format, which the program's reader recognizes by its content.
Imports ClosedXML.Excel

Public Class Sat
    Inherits ServidorHttp

    Private ReadOnly archivo As String

    Public Sub New(puerto As Integer, archivoDatos As String)
        MyBase.New(puerto)
        archivo = archivoDatos
    End Sub

    Protected Overrides Sub Atender(ctx As HttpListenerContext)
        If Not File.Exists(archivo) Then Responder(ctx, 404, "") : Return
        Using wb As New XLWorkbook(), ms As New MemoryStream()
            For Each hoja In File.ReadAllLines(archivo).Where(Function(l) l.Contains("|")).Select(Function(l) l.Split("|"c)).GroupBy(Function(p) p(0))
                Dim ws = wb.Worksheets.Add(hoja.Key)
                ws.Cell(1, 1).Value = "Catálogo " & hoja.Key
                ws.Cell(3, 1).Value = hoja.Key : ws.Cell(3, 2).Value = "Descripción"
                Dim fila = 4
                For Each p In hoja
                    ws.Cell(fila, 1).SetValue(p(1)) : ws.Cell(fila, 2).SetValue(p(2))
                    fila += 1
                Next
            Next
            wb.SaveAs(ms)
            Responder(ctx, 200, ms.ToArray())
        End Using
    End Sub
End Class
