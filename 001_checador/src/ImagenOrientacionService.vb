' Decodes image bytes and returns a copy turned upright according to the orientation value in its
' metadata. The stream and the decoded original are released before returning, so the caller owns
' the returned Bitmap.
Imports System.Drawing.Imaging

Public Module ImagenOrientacionService
    Public Function CrearImagenOrientada(bytes() As Byte) As Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return Nothing
        End If

        Using ms As New IO.MemoryStream(bytes)
            Using original As Image = Image.FromStream(ms)
                ' Stays 1, meaning no change, when the property is absent, unreadable or outside 2
                ' to 8; only the first byte of its value is read.
                Dim orientacion As Integer = 1
                Try
                    If original.PropertyIdList.Contains(&H112) Then
                        orientacion = original.GetPropertyItem(&H112).Value(0)
                    End If
                Catch
                    orientacion = 1
                End Try

                ' The copy is needed because an image from Image.FromStream depends on its stream,
                ' and that stream is disposed here.
                Dim resultado As New Bitmap(original)

                Select Case orientacion
                    Case 2
                        resultado.RotateFlip(RotateFlipType.RotateNoneFlipX)
                    Case 3
                        resultado.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 4
                        resultado.RotateFlip(RotateFlipType.Rotate180FlipX)
                    Case 5
                        resultado.RotateFlip(RotateFlipType.Rotate90FlipX)
                    Case 6
                        resultado.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Case 7
                        resultado.RotateFlip(RotateFlipType.Rotate270FlipX)
                    Case 8
                        resultado.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End Select

                Return resultado
            End Using
        End Using
    End Function
End Module
