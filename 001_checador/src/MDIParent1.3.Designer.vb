Partial Class MDIParent1
    Inherits System.Windows.Forms.Form

    Private WithEvents ChecadasPorChecadorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ReportePrestamosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ReporteAdelantosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ReporteConceptosNominaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ReporteEmpleadosGeneralToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RevisionChecadasMovilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents AccesosUsuariosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents CambiarMiPasswordToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RespaldoNubeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ModulosSistemaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents ConfiguracionEmpresaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Private WithEvents RhTiposIncidenciaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhExpedienteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhMinutasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhDocumentosPorVencerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhDocumentoTiposToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhPerfilPuestoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhBancoPreguntasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhVacantesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhEntrevistaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhEntrevistadoresToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Private WithEvents RhTurnosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhJornadasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhAutorizacionesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhVacacionesLeyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhHistorialLaboralToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhCreditosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhBajaFiniquitoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents RhUniformesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Private WithEvents FiscalModuloToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents FiscalCatEmpleadosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents FiscalCapturaSbcToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
