''' <summary>
''' A form class that declares no fields, methods or event handlers.
''' </summary>
Public Class MyForm

End Class
