''' <summary>
''' A form class that declares no members or handlers here.
''' </summary>
Public Class viewLogfile

End Class
