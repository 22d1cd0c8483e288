''' <summary>
''' An empty form class that declares no fields, methods or handlers.
''' </summary>
Friend Class Form1

End Class
