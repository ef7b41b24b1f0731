Partial Class MDIParent1
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDIParent1))
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.PruebasConexiónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.FormulariosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SucursalesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UsuariosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltaUsuariosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModificaciónDeContraseñasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FormulariosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AltaFormulariosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModificacionFormulariosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GestionPermisosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChecadoresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CrudeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmpleadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HomologacionEmpleadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmpleadosRealToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReporteHomologadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SincronizarChecadoresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReportesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReporteDeAsistenciaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AsistenciaPorSucursalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip = New System.Windows.Forms.ToolStrip()
        Me.NewToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.OpenToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.EmpleadosToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmpleadosToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.JefesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HomologaciónEmpleadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmpleadosRealToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReporteHomologacionEmpleadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip.SuspendLayout()
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.ReportesToolStripMenuItem, Me.HelpMenu})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(1083, 24)
        Me.MenuStrip.TabIndex = 5
        Me.MenuStrip.Text = "MenuStrip"
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PruebasConexiónToolStripMenuItem, Me.ToolStripSeparator4, Me.EmpleadosToolStripMenuItem1, Me.ChecadoresToolStripMenuItem, Me.ExitToolStripMenuItem, Me.FormulariosToolStripMenuItem})
        Me.FileMenu.ImageTransparentColor = System.Drawing.SystemColors.ActiveBorder
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Size = New System.Drawing.Size(59, 20)
        Me.FileMenu.Text = "&General"
        '
        'PruebasConexiónToolStripMenuItem
        '
        Me.PruebasConexiónToolStripMenuItem.Name = "PruebasConexiónToolStripMenuItem"
        Me.PruebasConexiónToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.PruebasConexiónToolStripMenuItem.Text = "Pruebas Conexión"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(177, 6)
        '
        'FormulariosToolStripMenuItem
        '
        Me.FormulariosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SucursalesToolStripMenuItem, Me.UsuariosToolStripMenuItem, Me.FormulariosToolStripMenuItem1, Me.GestionPermisosToolStripMenuItem})
        Me.FormulariosToolStripMenuItem.Name = "FormulariosToolStripMenuItem"
        Me.FormulariosToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.FormulariosToolStripMenuItem.Text = "Sistema"
        '
        'SucursalesToolStripMenuItem
        '
        Me.SucursalesToolStripMenuItem.Name = "SucursalesToolStripMenuItem"
        Me.SucursalesToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.SucursalesToolStripMenuItem.Text = "Sucursales"
        '
        'UsuariosToolStripMenuItem
        '
        Me.UsuariosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AltaUsuariosToolStripMenuItem, Me.ModificaciónDeContraseñasToolStripMenuItem})
        Me.UsuariosToolStripMenuItem.Name = "UsuariosToolStripMenuItem"
        Me.UsuariosToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.UsuariosToolStripMenuItem.Text = "Usuarios"
        '
        'AltaUsuariosToolStripMenuItem
        '
        Me.AltaUsuariosToolStripMenuItem.Name = "AltaUsuariosToolStripMenuItem"
        Me.AltaUsuariosToolStripMenuItem.Size = New System.Drawing.Size(228, 22)
        Me.AltaUsuariosToolStripMenuItem.Text = "Alta Usuarios"
        '
        'ModificaciónDeContraseñasToolStripMenuItem
        '
        Me.ModificaciónDeContraseñasToolStripMenuItem.Name = "ModificaciónDeContraseñasToolStripMenuItem"
        Me.ModificaciónDeContraseñasToolStripMenuItem.Size = New System.Drawing.Size(228, 22)
        Me.ModificaciónDeContraseñasToolStripMenuItem.Text = "Modificación de Contraseñas"
        '
        'FormulariosToolStripMenuItem1
        '
        Me.FormulariosToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AltaFormulariosToolStripMenuItem, Me.ModificacionFormulariosToolStripMenuItem})
        Me.FormulariosToolStripMenuItem1.Name = "FormulariosToolStripMenuItem1"
        Me.FormulariosToolStripMenuItem1.Size = New System.Drawing.Size(180, 22)
        Me.FormulariosToolStripMenuItem1.Text = "Formularios"
        '
        'AltaFormulariosToolStripMenuItem
        '
        Me.AltaFormulariosToolStripMenuItem.Name = "AltaFormulariosToolStripMenuItem"
        Me.AltaFormulariosToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.AltaFormulariosToolStripMenuItem.Text = "Alta Formularios"
        '
        'ModificacionFormulariosToolStripMenuItem
        '
        Me.ModificacionFormulariosToolStripMenuItem.Name = "ModificacionFormulariosToolStripMenuItem"
        Me.ModificacionFormulariosToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ModificacionFormulariosToolStripMenuItem.Text = "Modificacion Formularios"
        '
        'GestionPermisosToolStripMenuItem
        '
        Me.GestionPermisosToolStripMenuItem.Name = "GestionPermisosToolStripMenuItem"
        Me.GestionPermisosToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.GestionPermisosToolStripMenuItem.Text = "Gestion Permisos"
        '
        'ChecadoresToolStripMenuItem
        '
        Me.ChecadoresToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CrudeToolStripMenuItem, Me.EmpleadosToolStripMenuItem, Me.HomologacionEmpleadosToolStripMenuItem, Me.EmpleadosRealToolStripMenuItem, Me.ReporteHomologadosToolStripMenuItem, Me.SincronizarChecadoresToolStripMenuItem})
        Me.ChecadoresToolStripMenuItem.Name = "ChecadoresToolStripMenuItem"
        Me.ChecadoresToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ChecadoresToolStripMenuItem.Text = "Checadores"
        '
        'CrudeToolStripMenuItem
        '
        Me.CrudeToolStripMenuItem.Name = "CrudeToolStripMenuItem"
        Me.CrudeToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.CrudeToolStripMenuItem.Text = "Checadores"
        '
        'EmpleadosToolStripMenuItem
        '
        Me.EmpleadosToolStripMenuItem.Name = "EmpleadosToolStripMenuItem"
        Me.EmpleadosToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.EmpleadosToolStripMenuItem.Text = "Empleados"
        '
        'HomologacionEmpleadosToolStripMenuItem
        '
        Me.HomologacionEmpleadosToolStripMenuItem.Name = "HomologacionEmpleadosToolStripMenuItem"
        Me.HomologacionEmpleadosToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.HomologacionEmpleadosToolStripMenuItem.Text = "Homologacion Empleados"
        '
        'EmpleadosRealToolStripMenuItem
        '
        Me.EmpleadosRealToolStripMenuItem.Name = "EmpleadosRealToolStripMenuItem"
        Me.EmpleadosRealToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.EmpleadosRealToolStripMenuItem.Text = "Empleados Real"
        '
        'ReporteHomologadosToolStripMenuItem
        '
        Me.ReporteHomologadosToolStripMenuItem.Name = "ReporteHomologadosToolStripMenuItem"
        Me.ReporteHomologadosToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.ReporteHomologadosToolStripMenuItem.Text = "Reporte Homologados"
        '
        'SincronizarChecadoresToolStripMenuItem
        '
        Me.SincronizarChecadoresToolStripMenuItem.Name = "SincronizarChecadoresToolStripMenuItem"
        Me.SincronizarChecadoresToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.SincronizarChecadoresToolStripMenuItem.Text = "Sincronizar Checadores"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ExitToolStripMenuItem.Text = "&Salir"
        '
        'ReportesToolStripMenuItem
        '
        Me.ReportesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReporteDeAsistenciaToolStripMenuItem, Me.AsistenciaPorSucursalToolStripMenuItem})
        Me.ReportesToolStripMenuItem.Name = "ReportesToolStripMenuItem"
        Me.ReportesToolStripMenuItem.Size = New System.Drawing.Size(65, 20)
        Me.ReportesToolStripMenuItem.Text = "Reportes"
        '
        'ReporteDeAsistenciaToolStripMenuItem
        '
        Me.ReporteDeAsistenciaToolStripMenuItem.Name = "ReporteDeAsistenciaToolStripMenuItem"
        Me.ReporteDeAsistenciaToolStripMenuItem.Size = New System.Drawing.Size(185, 22)
        Me.ReporteDeAsistenciaToolStripMenuItem.Text = "Reporte de asistencia"
        '
        'AsistenciaPorSucursalToolStripMenuItem
        '
        Me.AsistenciaPorSucursalToolStripMenuItem.Name = "AsistenciaPorSucursalToolStripMenuItem"
        Me.AsistenciaPorSucursalToolStripMenuItem.Size = New System.Drawing.Size(185, 22)
        Me.AsistenciaPorSucursalToolStripMenuItem.Text = "Asistencia por sucursal"
        '
        'HelpMenu
        '
        Me.HelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator8, Me.AboutToolStripMenuItem})
        Me.HelpMenu.Name = "HelpMenu"
        Me.HelpMenu.Size = New System.Drawing.Size(53, 20)
        Me.HelpMenu.Text = "Ay&uda"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(132, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(135, 22)
        Me.AboutToolStripMenuItem.Text = "&Acerca de..."
        '
        'ToolStrip
        '
        Me.ToolStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripButton, Me.OpenToolStripButton, Me.ToolStripSeparator1, Me.ToolStripButton1, Me.ToolStripButton2, Me.ToolStripButton3})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(1083, 27)
        Me.ToolStrip.TabIndex = 6
        Me.ToolStrip.Text = "ToolStrip"
        '
        'NewToolStripButton
        '
        Me.NewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewToolStripButton.Image = CType(resources.GetObject("NewToolStripButton.Image"), System.Drawing.Image)
        Me.NewToolStripButton.ImageTransparentColor = System.Drawing.Color.Black
        Me.NewToolStripButton.Name = "NewToolStripButton"
        Me.NewToolStripButton.Size = New System.Drawing.Size(24, 24)
        Me.NewToolStripButton.Text = "Consulta Clientes"
        '
        'OpenToolStripButton
        '
        Me.OpenToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OpenToolStripButton.Image = CType(resources.GetObject("OpenToolStripButton.Image"), System.Drawing.Image)
        Me.OpenToolStripButton.ImageTransparentColor = System.Drawing.Color.Black
        Me.OpenToolStripButton.Name = "OpenToolStripButton"
        Me.OpenToolStripButton.Size = New System.Drawing.Size(24, 24)
        Me.OpenToolStripButton.Text = "Equipos"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButton1.Text = "Corte de Caja"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton2.Image = CType(resources.GetObject("ToolStripButton2.Image"), System.Drawing.Image)
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButton2.Text = "Quejas Clientes"
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton3.Image = CType(resources.GetObject("ToolStripButton3.Image"), System.Drawing.Image)
        Me.ToolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButton3.Text = "Alta Inventario"
        '
        'StatusStrip
        '
        Me.StatusStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 553)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(1083, 22)
        Me.StatusStrip.TabIndex = 7
        Me.StatusStrip.Text = "StatusStrip"
        '
        'ToolStripStatusLabel
        '
        Me.ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        Me.ToolStripStatusLabel.Size = New System.Drawing.Size(42, 17)
        Me.ToolStripStatusLabel.Text = "Estado"
        '
        'EmpleadosToolStripMenuItem1
        '
        Me.EmpleadosToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EmpleadosToolStripMenuItem2, Me.JefesToolStripMenuItem, Me.HomologaciónEmpleadosToolStripMenuItem, Me.EmpleadosRealToolStripMenuItem1, Me.ReporteHomologacionEmpleadosToolStripMenuItem})
        Me.EmpleadosToolStripMenuItem1.Name = "EmpleadosToolStripMenuItem1"
        Me.EmpleadosToolStripMenuItem1.Size = New System.Drawing.Size(180, 22)
        Me.EmpleadosToolStripMenuItem1.Text = "Empleados"
        '
        'EmpleadosToolStripMenuItem2
        '
        Me.EmpleadosToolStripMenuItem2.Name = "EmpleadosToolStripMenuItem2"
        Me.EmpleadosToolStripMenuItem2.Size = New System.Drawing.Size(180, 22)
        Me.EmpleadosToolStripMenuItem2.Text = "Empleados"
        '
        'JefesToolStripMenuItem
        '
        Me.JefesToolStripMenuItem.Name = "JefesToolStripMenuItem"
        Me.JefesToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.JefesToolStripMenuItem.Text = "Jefes"
        '
        'HomologaciónEmpleadosToolStripMenuItem
        '
        Me.HomologaciónEmpleadosToolStripMenuItem.Name = "HomologaciónEmpleadosToolStripMenuItem"
        Me.HomologaciónEmpleadosToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.HomologaciónEmpleadosToolStripMenuItem.Text = "Homologación Empleados"
        '
        'EmpleadosRealToolStripMenuItem1
        '
        Me.EmpleadosRealToolStripMenuItem1.Name = "EmpleadosRealToolStripMenuItem1"
        Me.EmpleadosRealToolStripMenuItem1.Size = New System.Drawing.Size(215, 22)
        Me.EmpleadosRealToolStripMenuItem1.Text = "Empleados Real"
        '
        'ReporteHomologacionEmpleadosToolStripMenuItem
        '
        Me.ReporteHomologacionEmpleadosToolStripMenuItem.Name = "ReporteHomologacionEmpleadosToolStripMenuItem"
        Me.ReporteHomologacionEmpleadosToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.ReporteHomologacionEmpleadosToolStripMenuItem.Text = "Reporte Homologacion Empleados"
        '
        'MDIParent1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1083, 575)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Controls.Add(Me.StatusStrip)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "MDIParent1"
        Me.Text = "SISTEMA INFORMATICO ADMINISTRATIVO"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents HelpMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents NewToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents OpenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ReportesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents FormulariosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
