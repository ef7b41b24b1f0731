' Small HTTP server on this machine (HttpListener) shared by the stand-ins in this folder.
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Public MustInherit Class ServidorHttp
    Private ReadOnly escucha As New HttpListener()
    Public ReadOnly Property Base As String
    Protected Shared ReadOnly Json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

    Protected Sub New(puerto As Integer)
        Base = "http://127.0.0.1:" & puerto
        escucha.Prefixes.Add(Base & "/")
    End Sub

    Public Sub Iniciar()
        escucha.Start()
        Dim hilo As New Thread(Sub()
                                   While escucha.IsListening
                                       Dim ctx As HttpListenerContext
                                       Try
                                           ctx = escucha.GetContext()
                                       Catch
                                           Exit While
                                       End Try
                                       Try
                                           Atender(ctx)
                                       Catch ex As Exception
                                           Responder(ctx, 500, New Dictionary(Of String, Object) From {{"message", ex.Message}})
                                       End Try
                                   End While
                               End Sub) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Detener()
        escucha.Stop()
    End Sub

    Protected MustOverride Sub Atender(ctx As HttpListenerContext)

    Protected Shared Function LeerCuerpo(ctx As HttpListenerContext) As Byte()
        Using ms As New MemoryStream()
            ctx.Request.InputStream.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Protected Shared Function LeerJson(ctx As HttpListenerContext) As Dictionary(Of String, Object)
        Dim texto = Encoding.UTF8.GetString(LeerCuerpo(ctx))
        Return If(TryCast(Json.DeserializeObject(If(texto = "", "{}", texto)), Dictionary(Of String, Object)), New Dictionary(Of String, Object))
    End Function

    Protected Shared Sub Responder(ctx As HttpListenerContext, estado As Integer, cuerpo As Object)
        Dim bytes = If(TypeOf cuerpo Is Byte(), DirectCast(cuerpo, Byte()), Encoding.UTF8.GetBytes(If(TypeOf cuerpo Is String, CStr(cuerpo), Json.Serialize(cuerpo))))
        ctx.Response.StatusCode = estado
        If Not TypeOf cuerpo Is Byte() Then ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Class
