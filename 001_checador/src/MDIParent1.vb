' Declares the main form's menu entries, three groups of form names, and the form's construction
' and disposal. Six menu items are created with fixed captions as fields are initialized, which
' happens before the constructor's InitializeComponent call. The two report items have no
' initializer, so they start as Nothing. The name arrays are shared by every instance of the form.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MDIParent1
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' No New here, so this field and the next hold Nothing until something assigns them.
    ''' </summary>
    Private ReportesChecadoresToolStripMenuItem As ToolStripMenuItem
    Private ReportesNominaToolStripMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Because of New, the item exists before InitializeComponent runs, so Handles clauses can bind
    ''' to its events.
    ''' </summary>
    Private WithEvents RhToolStripMenuItem As New ToolStripMenuItem("Recursos Humanos")
    Private WithEvents KeplerToolStripMenuItem As New ToolStripMenuItem("Kepler")
    Private WithEvents KeplerBonoCajerosToolStripMenuItem As New ToolStripMenuItem("Bono de cajeros...")
    Private WithEvents KeplerVinculosToolStripMenuItem As New ToolStripMenuItem("Vínculos de cajeros y conceptos...")
    Private WithEvents KeplerConexionToolStripMenuItem As New ToolStripMenuItem("Conexión a Kepler...")
    Private WithEvents FiscalToolStripMenuItem As New ToolStripMenuItem("Fiscal")

    Private m_ChildFormNumber As Integer

    ''' <summary>
    ''' ReadOnly fixes only the array reference; its elements can still be changed.
    ''' </summary>
    Private Shared ReadOnly FormulariosFiscales() As String = {
        "fiscalModulo",
        "catEmpleadosFiscal",
        "capturaSbcEmpleado",
        "mapeoConceptosFiscal",
        "timbrarPrenomina",
        "estadoTimbresFiscal",
        "anexoFiscalNomina",
        "tablasFiscalesOficiales"
        }

    Private Shared ReadOnly FormulariosMovil() As String = {
        "revisionChecadasMoviles",
        "auditoriaChecadasMoviles",
        "completarAltasWeb",
        "revisionChecadasWeb"
        }

    Private Shared ReadOnly FormulariosRh() As String = {
        "rhTiposIncidencia",
        "rhDocumentoTipos",
        "rhPerfilPuesto",
        "rhBancoPreguntas",
        "rhEntrevista",
        "rhExpediente",
        "rhDocumentosPorVencer",
        "rhTurnos",
        "rhJornadas",
        "rhAutorizaciones",
        "rhVacacionesLey",
        "rhHistorialLaboral",
        "rhCreditos",
        "rhBajaFiniquito",
        "rhUniformes",
        "rhMinutas",
        "rhBajaExpediente"
        }

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws.
        Try
            ' When disposing is False, the managed container is left untouched; a Nothing
            ' container is skipped.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
