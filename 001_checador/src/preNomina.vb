' Holds the controls and in-memory state of a prenómina form, and runs its startup and
' live-refresh path. On load, cargando is raised while the form is built, the period and branch
' lists are filled and the date range is set. After that, a calculation runs with zeros as both
' arguments, and live changes are bound to RefrescarEnVivo. RefrescarEnVivo recalculates only when
' loading has ended, both combos hold a real selection, the start date is not after the end date,
' and the state is not BLOQUEADA. IdSucursalDelCombo turns the branch combo's selection into an
' integer and gives 0 when no usable value is present.
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms


Partial Public Class preNomina
    Inherits Form

    ''' <summary>
    ''' Stays True for the whole load sequence so RefrescarEnVivo skips recalculating while combos
    ''' and dates are still being filled.
    ''' </summary>
    Private cargando As Boolean = False
    Private ajustandoFechas As Boolean = False
    Private WithEvents cboPeriodo As New ComboBox()
    Private WithEvents cboSucursal As New ComboBox()
    Private ReadOnly txtEmpleado As New TextBox()
    Private campoEmpleado As CampoEmpleado
    Private WithEvents btnNuevoPeriodo As New Button()
    Private WithEvents btnNuevaSucursal As New Button()
    Private WithEvents dtpInicio As New DateTimePicker()
    Private WithEvents dtpFin As New DateTimePicker()
    Private btnCalcular As New Button()
    Private btnAplicarAdelantos As New Button()
    Private WithEvents btnDiferirAdelanto As New Button()
    Private WithEvents btnGuardarPrenomina As New Button()
    Private WithEvents btnCerrarPrenomina As New Button()
    Private WithEvents btnReabrirPrenomina As New Button()
    Private WithEvents btnVistaPrevia As New Button()
    Private WithEvents btnVistaResumen As New Button()
    Private WithEvents btnReciboEmpleado As New Button()
    Private WithEvents btnVistaRecibos As New Button()
    Private WithEvents btnImprimirRecibos As New Button()
    Private WithEvents btnEtiquetas As New Button()
    Private WithEvents chkSoloIncidencias As New CheckBox()
    Private WithEvents cboTipoIncidencia As New ComboBox()
    Private lblResumen As New Label()
    Private lblEstadoPrenomina As New Label()
    Private WithEvents dgvPrenomina As New DataGridView()
    Private WithEvents dgvDetalle As New DataGridView()
    Private numCapturaValor As New NumericUpDown()
    Private numCapturaFactor As New NumericUpDown()
    Private btnAutorizarConcepto As New Button()
    Private btnDarDeBajaConcepto As New Button()
    Private btnConceptoUnico As New Button()
    Private _conceptoAutorizadoActual As Boolean = False
    Private _conceptoRemovibleActual As Boolean = False
    Private _conceptoCanceladoActual As Boolean = False
    Private _notaBaja As String = ""
    Private _actualizarBaja As Boolean = False
    Private _notaAutorizacion As String = ""
    Private _actualizarAutorizacion As Boolean = False
    Private _capturaModificada As Boolean = False
    Private WithEvents btnRestablecerEmpleado As New Button()
    Private WithEvents btnVerChecadas As New Button()
    Private WithEvents btnJustificarFalta As New Button()
    Private WithEvents btnDiferirPrestamo As New Button()
    Private detallesPorEmpleado As New Dictionary(Of Integer, DataTable)()
    Private prenominaCompleta As DataTable = Nothing
    Private incluirChecadasEnRecibos As Boolean = False
    Private mostrarQuienAutorizoEnRecibos As Boolean = False
    Private prenominaActualId As Integer = 0
    Private prenominaEstado As String = ""
    Private _ultimoAvisoNominaAnteriorClave As String = ""
    Private _pendingDeferrals As New Dictionary(Of Integer, (Motivo As String, NextInicio As Date, NextFin As Date))
    Private _pendingPrestamoDeferrals As New Dictionary(Of Integer, String)
    Private _pendingJustificaciones As New Dictionary(Of Integer, List(Of (Fecha As Date, Tipo As String, Observacion As String)))
    Private _pendingRetardos As New Dictionary(Of Integer, List(Of (Fecha As Date, IdSucursal As Integer, Observacion As String)))
    Private retardosPorEmpleado As New Dictionary(Of Integer, List(Of (Fecha As Date, Duracion As TimeSpan)))
    Private _deferralPeriodoInicio As Date = Date.MinValue
    Private _deferralPeriodoFin As Date = Date.MinValue
    Private Const FiltroTipoPeriodoSucursal As String = " AND id_periodo=(SELECT IFNULL(id_periodo_default,1) FROM sucursales WHERE id=@idSucursal)"

    Public Sub New()
    End Sub

    Private Sub preNomina_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cargando = True
        PrepararFormulario()
        CargarPeriodos()
        CargarSucursales()
        AjustarRangoPeriodo(Date.Today)
        cargando = False
        CalcularPrenomina(0, 0)
        ' The last argument is a function rather than a value, so _capturaModificada is read at
        ' the moment it is invoked, not at load time.
        CambiosEnVivo.Vincular(Me, AddressOf RefrescarEnVivo, Function() _capturaModificada)
    End Sub

    Private Sub RefrescarEnVivo()
        ' A DataRowView in SelectedValue means the combo's value member isn't resolved yet, as
        ' happens while its DataSource is being assigned; recalculating then would pass a row
        ' object instead of an id.
        If Not cargando AndAlso cboPeriodo.SelectedValue IsNot Nothing AndAlso cboSucursal.SelectedValue IsNot Nothing AndAlso Not TypeOf cboSucursal.SelectedValue Is DataRowView Then
            ' The comparison ignores case, so a state stored as "bloqueada" also stops the
            ' recalculation.
            If dtpInicio.Value.Date <= dtpFin.Value.Date AndAlso Not prenominaEstado.Equals("BLOQUEADA", StringComparison.OrdinalIgnoreCase) Then
                CalcularPrenomina(0, 0)
            End If
        End If
    End Sub

    Private Function IdSucursalDelCombo() As Integer
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then
            Return 0
        Else
            Dim id As Integer = 0
            ' TryParse leaves id at 0 when the text isn't an integer: "12" gives 12, "abc" gives
            ' 0.
            Integer.TryParse(cboSucursal.SelectedValue.ToString(), id)
            Return id
        End If
    End Function

End Class
