' Starts one of the stand-in servers of this folder on 127.0.0.1 until Enter is pressed:
'   servicios respaldo <puerto> <clave de instalacion> <carpeta>
'   servicios actualizaciones <puerto> <carpeta>
'   servicios vps <puerto> <clave de sync> <archivo de datos .json>
'   servicios portal <puerto> <carpeta> <hash SHA-256 aceptado para superadmin>
'   servicios pac <puerto> <usuario> <clave> <carpeta>
'   servicios sat <puerto> <archivo de datos>
Public Module Programa
    Public Function Main(args As String()) As Integer
        Dim servidor As ServidorHttp
        Select Case If(args.Length > 0, args(0), "")
            Case "respaldo" : servidor = New RespaldoNube(CInt(args(1)), args(2), args(3))
            Case "actualizaciones" : servidor = New PortalActualizaciones(CInt(args(1)), args(2))
            Case "vps" : servidor = New Vps(CInt(args(1)), args(2), args(3))
            Case "portal" : servidor = New Portal(CInt(args(1)), args(2), args(3))
            Case "pac" : servidor = New Pac(CInt(args(1)), args(2), args(3), args(4))
            Case "sat" : servidor = New Sat(CInt(args(1)), args(2))
            Case Else
                Console.Error.WriteLine("uso: servicios respaldo <puerto> <clave> <carpeta> | actualizaciones <puerto> <carpeta> | vps <puerto> <clave> <datos.json> | portal <puerto> <carpeta> <hash> | pac <puerto> <usuario> <clave> <carpeta> | sat <puerto> <datos>")
                Return 2
        End Select
        servidor.Iniciar()
        Console.WriteLine("Escuchando en " & servidor.Base)
        If Console.IsInputRedirected Then
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Else
            Console.ReadLine()
        End If
        servidor.Detener()
        Return 0
    End Function
End Module
