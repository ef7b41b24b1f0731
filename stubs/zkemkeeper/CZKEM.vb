' STAND-IN for the time-clock vendor's COM SDK (zkemkeeper), which needs a Windows device
' driver and a real clock. It is not the SDK: it serves one plain text file per clock address,
' <folder>/<ip>_<port>.txt, where <folder> is the ZKEM_DATOS environment variable (default
' <temp>/zkem). A test or a tryer writes the file; lines are:
'   serial=<serial>
'   user|<pin>|<name>|<password>|<privilege>|<1/0 enabled>
'   log|<pin>|<verify>|<inout>|<yyyy-MM-dd HH:mm:ss>|<workcode>
'   photo|<file name>|<base64>
' Connect_Net fails for an address with no file; SSR_SetUserInfo writes its user back to the file.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace zkemkeeper

    Public Interface CZKEM
        Function Connect_Net(IPAdd As String, Portl As Integer) As Boolean
        Sub Disconnect()
        Function GetSerialNumber(dwMachineNumber As Integer, ByRef dwSerialNumber As String) As Boolean
        Function EnableDevice(dwMachineNumber As Integer, bFlag As Boolean) As Boolean
        Function ReadAllUserID(dwMachineNumber As Integer) As Boolean
        Function SSR_GetAllUserInfo(dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef Name As String, ByRef Password As String, ByRef Privilege As Integer, ByRef Enabled As Boolean) As Boolean
        Function SSR_SetUserInfo(dwMachineNumber As Integer, dwEnrollNumber As String, Name As String, Password As String, Privilege As Integer, Enabled As Boolean) As Boolean
        Function ReadGeneralLogData(dwMachineNumber As Integer) As Boolean
        Function SSR_GetGeneralLogData(dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef dwVerifyMode As Integer, ByRef dwInOutMode As Integer, ByRef dwYear As Integer, ByRef dwMonth As Integer, ByRef dwDay As Integer, ByRef dwHour As Integer, ByRef dwMinute As Integer, ByRef dwSecond As Integer, ByRef dwWorkCode As Integer) As Boolean
        Function RefreshData(dwMachineNumber As Integer) As Boolean
        Function GetAllUserPhoto(dwMachineNumber As Integer, PhotoPath As String) As Boolean
        Function DownloadUserPhoto(dwMachineNumber As Integer, PhotoName As String, PhotoPath As String) As Boolean
        Function DownloadUserPhotoDataStr(dwMachineNumber As Integer, PhotoName As String, ByRef PhotoData As String, ByRef PhotoLength As Integer) As Boolean
        Function GetPhotoByName(dwMachineNumber As Integer, PhotoName As String, ByRef PhotoData As Byte, ByRef PhotoLength As Integer) As Boolean
        Function GetPhotoCount(dwMachineNumber As Integer, ByRef dwCount As Integer, iFlag As Integer) As Boolean
        Function GetUserFacePhotoCount(dwMachineNumber As Integer, ByRef dwCount As Integer) As Boolean
    End Interface

    Public Class CZKEMClass
        Implements CZKEM

        Private archivo As String
        Private lineas As New List(Of String)
        Private usuarios As New Queue(Of String())
        Private marcas As New Queue(Of String())

        Private Function Campos(tipo As String) As List(Of String())
            Return lineas.Select(Function(l) l.Split("|"c)).Where(Function(p) p(0) = tipo).ToList()
        End Function

        Public Function Connect_Net(IPAdd As String, Portl As Integer) As Boolean Implements CZKEM.Connect_Net
            Dim carpeta = If(Environment.GetEnvironmentVariable("ZKEM_DATOS"), Path.Combine(Path.GetTempPath(), "zkem"))
            archivo = Path.Combine(carpeta, IPAdd & "_" & Portl & ".txt")
            If Not File.Exists(archivo) Then archivo = Nothing : Return False
            lineas = File.ReadAllLines(archivo).Where(Function(l) l.Trim() <> "").ToList()
            Return True
        End Function

        Public Sub Disconnect() Implements CZKEM.Disconnect
            archivo = Nothing
        End Sub

        Public Function GetSerialNumber(dwMachineNumber As Integer, ByRef dwSerialNumber As String) As Boolean Implements CZKEM.GetSerialNumber
            Dim l = lineas.FirstOrDefault(Function(x) x.StartsWith("serial="))
            If archivo Is Nothing OrElse l Is Nothing Then Return False
            dwSerialNumber = l.Substring(7).Trim()
            Return True
        End Function

        ''' <summary>
        ''' bFlag is ignored and the clock is neither locked nor unlocked; this stub only reports
        ''' whether a file is open, while the SDK's EnableDevice enables or disables the device
        ''' itself.
        ''' </summary>
        Public Function EnableDevice(dwMachineNumber As Integer, bFlag As Boolean) As Boolean Implements CZKEM.EnableDevice
            Return archivo IsNot Nothing
        End Function

        Public Function ReadAllUserID(dwMachineNumber As Integer) As Boolean Implements CZKEM.ReadAllUserID
            If archivo Is Nothing Then Return False
            usuarios = New Queue(Of String())(Campos("user"))
            Return True
        End Function

        Public Function SSR_GetAllUserInfo(dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef Name As String, ByRef Password As String, ByRef Privilege As Integer, ByRef Enabled As Boolean) As Boolean Implements CZKEM.SSR_GetAllUserInfo
            If archivo Is Nothing Then Return False
            If usuarios.Count = 0 AndAlso Campos("user").Count > 0 AndAlso dwEnrollNumber = "" Then usuarios = New Queue(Of String())(Campos("user"))
            If usuarios.Count = 0 Then Return False
            Dim p = usuarios.Dequeue()
            dwEnrollNumber = p(1) : Name = p(2) : Password = p(3)
            Privilege = CInt(p(4)) : Enabled = p(5) = "1"
            Return True
        End Function

        Public Function SSR_SetUserInfo(dwMachineNumber As Integer, dwEnrollNumber As String, Name As String, Password As String, Privilege As Integer, Enabled As Boolean) As Boolean Implements CZKEM.SSR_SetUserInfo
            If archivo Is Nothing Then Return False
            lineas.RemoveAll(Function(l) l.StartsWith("user|" & dwEnrollNumber & "|"))
            lineas.Add(String.Join("|", "user", dwEnrollNumber, Name, Password, Privilege, If(Enabled, "1", "0")))
            File.WriteAllLines(archivo, lineas)
            Return True
        End Function

        Public Function ReadGeneralLogData(dwMachineNumber As Integer) As Boolean Implements CZKEM.ReadGeneralLogData
            If archivo Is Nothing Then Return False
            marcas = New Queue(Of String())(Campos("log"))
            Return True
        End Function

        Public Function SSR_GetGeneralLogData(dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef dwVerifyMode As Integer, ByRef dwInOutMode As Integer, ByRef dwYear As Integer, ByRef dwMonth As Integer, ByRef dwDay As Integer, ByRef dwHour As Integer, ByRef dwMinute As Integer, ByRef dwSecond As Integer, ByRef dwWorkCode As Integer) As Boolean Implements CZKEM.SSR_GetGeneralLogData
            If archivo Is Nothing OrElse marcas.Count = 0 Then Return False
            Dim p = marcas.Dequeue()
            Dim f = DateTime.ParseExact(p(4), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            dwEnrollNumber = p(1) : dwVerifyMode = CInt(p(2)) : dwInOutMode = CInt(p(3))
            dwYear = f.Year : dwMonth = f.Month : dwDay = f.Day
            dwHour = f.Hour : dwMinute = f.Minute : dwSecond = f.Second
            dwWorkCode = CInt(p(5))
            Return True
        End Function

        ''' <summary>
        ''' Nothing is refreshed here: the stub only reports whether a file is open, while the SDK's
        ''' RefreshData makes the clock reload its data.
        ''' </summary>
        Public Function RefreshData(dwMachineNumber As Integer) As Boolean Implements CZKEM.RefreshData
            Return archivo IsNot Nothing
        End Function

        Private Function Foto(nombre As String) As Byte()
            Dim p = Campos("photo").FirstOrDefault(Function(x) String.Equals(x(1), nombre, StringComparison.OrdinalIgnoreCase))
            Return If(p Is Nothing, Nothing, Convert.FromBase64String(p(2)))
        End Function

        Private Shared Function Carpeta(ruta As String) As String
            Return ruta.Replace("\"c, Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar)
        End Function

        Public Function GetAllUserPhoto(dwMachineNumber As Integer, PhotoPath As String) As Boolean Implements CZKEM.GetAllUserPhoto
            If archivo Is Nothing Then Return False
            For Each p In Campos("photo")
                File.WriteAllBytes(Path.Combine(Carpeta(PhotoPath), p(1)), Convert.FromBase64String(p(2)))
            Next
            Return True
        End Function

        ''' <summary>
        ''' Unlike the other reading members, the two photo downloads skip the connection check, so
        ''' after Disconnect they still serve the lines read at the last Connect_Net; the SDK needs
        ''' a connected clock for them.
        ''' </summary>
        Public Function DownloadUserPhoto(dwMachineNumber As Integer, PhotoName As String, PhotoPath As String) As Boolean Implements CZKEM.DownloadUserPhoto
            Dim datos = Foto(PhotoName)
            If datos Is Nothing Then Return False
            File.WriteAllBytes(Path.Combine(Carpeta(PhotoPath), PhotoName), datos)
            Return True
        End Function

        Public Function DownloadUserPhotoDataStr(dwMachineNumber As Integer, PhotoName As String, ByRef PhotoData As String, ByRef PhotoLength As Integer) As Boolean Implements CZKEM.DownloadUserPhotoDataStr
            Dim datos = Foto(PhotoName)
            If datos Is Nothing Then Return False
            PhotoData = Convert.ToBase64String(datos) : PhotoLength = datos.Length
            Return True
        End Function

        ' A managed ByRef Byte cannot stand for the SDK's raw buffer, so this path reports no photo.
        Public Function GetPhotoByName(dwMachineNumber As Integer, PhotoName As String, ByRef PhotoData As Byte, ByRef PhotoLength As Integer) As Boolean Implements CZKEM.GetPhotoByName
            PhotoLength = 0
            Return False
        End Function

        Public Function GetPhotoCount(dwMachineNumber As Integer, ByRef dwCount As Integer, iFlag As Integer) As Boolean Implements CZKEM.GetPhotoCount
            If archivo Is Nothing Then Return False
            dwCount = Campos("photo").Count
            Return True
        End Function

        Public Function GetUserFacePhotoCount(dwMachineNumber As Integer, ByRef dwCount As Integer) As Boolean Implements CZKEM.GetUserFacePhotoCount
            Return GetPhotoCount(dwMachineNumber, dwCount, 0)
        End Function
    End Class

End Namespace
