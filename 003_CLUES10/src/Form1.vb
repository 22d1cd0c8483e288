''' <summary>
''' Declares an empty class with no members, fields or behavior.
''' </summary>
Friend Class Form1
End Class
