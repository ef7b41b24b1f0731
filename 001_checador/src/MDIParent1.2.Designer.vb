Partial Class MDIParent1
    Inherits System.Windows.Forms.Form

    Friend WithEvents SucursalesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GestionPermisosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PruebasConexiónToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChecadoresToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CrudeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EmpleadosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HomologacionEmpleadosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EmpleadosRealToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReporteHomologadosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SincronizarChecadoresToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UsuariosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AltaUsuariosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ModificaciónDeContraseñasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FormulariosToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents AltaFormulariosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ModificacionFormulariosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReporteDeAsistenciaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AsistenciaPorSucursalToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EmpleadosToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents EmpleadosToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents JefesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HomologaciónEmpleadosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EmpleadosRealToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ReporteHomologacionEmpleadosToolStripMenuItem As ToolStripMenuItem
    Private WithEvents ConceptosNominaToolStripMenuItem As ToolStripMenuItem
    Private WithEvents PrestamosEmpleadosToolStripMenuItem As ToolStripMenuItem
    Private WithEvents AdelantosEmpleadosToolStripMenuItem As ToolStripMenuItem
    Private WithEvents VacacionesEmpleadosToolStripMenuItem As ToolStripMenuItem
    Private WithEvents PermisosEmpleadosToolStripMenuItem As ToolStripMenuItem
    Private WithEvents PuestosEmpleadoToolStripMenuItem As ToolStripMenuItem
    Private WithEvents ReglasNominaToolStripMenuItem As ToolStripMenuItem
    Private WithEvents VariablesNominaToolStripMenuItem As ToolStripMenuItem
    Private WithEvents PreNominaToolStripMenuItem As ToolStripMenuItem
    Private WithEvents NominaToolStripMenuItem As ToolStripMenuItem
    Private WithEvents MovilToolStripMenuItem As ToolStripMenuItem
    Private WithEvents AuditoriaChecadasMovilesToolStripMenuItem As ToolStripMenuItem
    Private WithEvents PreNominaToolStripButton As ToolStripButton
    Private WithEvents AperturasSucursalToolStripMenuItem As ToolStripMenuItem
    Private WithEvents ChecadasEmpleadoSucursalToolStripMenuItem As ToolStripMenuItem
End Class
