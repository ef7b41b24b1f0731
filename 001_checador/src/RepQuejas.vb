''' <summary>
''' Declares a friend class with no fields, properties or methods of its own.
''' </summary>
Friend Class RepQuejas

End Class
