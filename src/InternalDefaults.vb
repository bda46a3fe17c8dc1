''' <summary>
''' Declares an empty class that holds no fields, methods or state.
''' </summary>
Friend Class InternalDefaults
End Class
